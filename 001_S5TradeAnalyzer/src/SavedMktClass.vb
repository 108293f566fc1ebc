''' <summary>
''' Remembers, per contract, where its Trade Summary window was last shown. The list is kept in
''' SavedMkts.txt in the user's application-data folder, one market a line:
''' symbol,last shown date,x,y.
''' </summary>
Public Class SavedMktClass
    Public Class SavedMkt
        Public Symbol As String
        Public LastShownDate As DateTime
        Public LocX As Integer
        Public Locy As Integer
    End Class

    ''' <summary>
    ''' A Collection of SavedMkt, keyed by SavedMkt.Symbol.
    ''' </summary>
    Public SavedMktList As New Collection

    Private SaveFile As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "SavedMkts.txt")

    ''' <summary>
    ''' Reads back the markets saved by SaveOffMkts. A line that does not parse is skipped.
    ''' </summary>
    Public Sub New()
        Dim Fields As String()
        Dim xmkt As SavedMkt

        If File.Exists(SaveFile) Then
            For Each Line As String In File.ReadAllLines(SaveFile)
                Fields = Line.Split(","c)
                If Fields.Length = 4 Then
                    Try
                        xmkt = New SavedMkt
                        xmkt.Symbol = Fields(0)
                        xmkt.LastShownDate = DateTime.Parse(Fields(1), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
                        xmkt.LocX = CInt(Fields(2))
                        xmkt.Locy = CInt(Fields(3))
                        If Not SavedMktList.Contains(xmkt.Symbol) Then Add(xmkt)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If
    End Sub

    Public Sub Add(ByVal xmkt As SavedMkt)
        SavedMktList.Add(xmkt, xmkt.Symbol)
    End Sub

    ''' <summary>
    ''' Writes the whole list, replacing the file.
    ''' </summary>
    Public Sub SaveOffMkts()
        Dim xsw As New StreamWriter(SaveFile)
        For Each xmkt As SavedMkt In SavedMktList
            xsw.WriteLine(xmkt.Symbol + "," + xmkt.LastShownDate.ToString("o") + "," + CStr(xmkt.LocX) + "," + CStr(xmkt.Locy))
        Next
        xsw.Close()
    End Sub
End Class
