' Stand-in for the broker's client library GF.Api (see GFApi.vb): the small CSV reader for its data folder.

Namespace GF.Api.Utils
    ''' <summary>Reads a data-folder CSV file with a header line; values hold no commas or quotes.</summary>
    Public NotInheritable Class Csv
        ''' <summary>One dictionary per line, keyed by the header's names; an empty list when the file is missing.</summary>
        Public Shared Function Read(Folder As String, FileName As String) As List(Of Dictionary(Of String, String))
            Dim Rows As New List(Of Dictionary(Of String, String))
            Dim FilePath As String = Path.Combine(Folder, FileName)
            If Not File.Exists(FilePath) Then Return Rows
            Dim Lines() As String = File.ReadAllLines(FilePath)
            If Lines.Length = 0 Then Return Rows
            Dim Names() As String = Lines(0).Split(","c)
            For i As Integer = 1 To Lines.Length - 1
                If Lines(i).Trim = "" Then Continue For
                Dim Values() As String = Lines(i).Split(","c)
                Dim Row As New Dictionary(Of String, String)
                For j As Integer = 0 To Names.Length - 1
                    Row(Names(j).Trim) = If(j < Values.Length, Values(j).Trim, "")
                Next
                Rows.Add(Row)
            Next
            Return Rows
        End Function

        ''' <summary>A number written with a point for decimals; 0 when empty.</summary>
        Public Shared Function Num(Text As String) As Double
            If Text = "" Then Return 0
            Return Double.Parse(Text, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
