Partial Public Class LAGrid

#Region "Display()"
    ''' <summary>
    ''' Shows the data arrays of the grid's type in the visible controls. Grid row r and column c
    ''' show text row r + VertOffset and text column c + HorOffset; cells past the data show blank.
    ''' </summary>
    Public Sub Display()
        Dim r As Integer
        Dim c As Integer
        Dim tr As Integer
        Dim tc As Integer
        Dim BkColr As Color
        For r = 0 To HighRow - 1
            tr = r + VertOff
            For c = 0 To HighCol - 1
                tc = c + HorOff
                ' The plain or alternating background, as Create and UnHighLightRow choose it. A
                ' cell colour with ARGB 0 means none is set.
                BkColr = BackColr
                If AltCols And r Mod 2 = 1 Then
                    BkColr = Color.LightGray
                End If
                If GrdTyp = GridType.Label Then
                    If tr < HighTxt And tc < HighTxtCols Then
                        Lbls(r, c).Text = Txts(tr, tc)
                        If Colrs(tr, tc).ToArgb <> 0 Then
                            BkColr = Colrs(tr, tc)
                        End If
                        Lbls(r, c).ForeColor = TxtColrs(tr, tc)
                        If TurnOnImg Then
                            Lbls(r, c).Image = Img(tr, tc)
                        End If
                    Else
                        Lbls(r, c).Text = ""
                        Lbls(r, c).ForeColor = Color.Black
                        If TurnOnImg Then
                            Lbls(r, c).Image = Nothing
                        End If
                    End If
                    Lbls(r, c).BackColor = BkColr
                ElseIf GrdTyp = GridType.TextBox Then
                    If tr < HighTxt And tc < HighTxtCols Then
                        TBs(r, c).Text = Txts(tr, tc)
                        If Colrs(tr, tc).ToArgb <> 0 Then
                            BkColr = Colrs(tr, tc)
                        End If
                        TBs(r, c).ForeColor = TxtColrs(tr, tc)
                    Else
                        TBs(r, c).Text = ""
                        TBs(r, c).ForeColor = Color.Black
                    End If
                    TBs(r, c).BackColor = BkColr
                ElseIf GrdTyp = GridType.Button Then
                    If tr < HighTxt And tc < HighTxtCols Then
                        Btns(r, c).Text = Txts(tr, tc)
                    Else
                        Btns(r, c).Text = ""
                    End If
                ElseIf GrdTyp = GridType.CheckBox Then
                    ' TFs is updated before the box, so CheckBox_Toggle raises nothing here.
                    If tr < HighTF And tc < HighCol Then
                        CBs(r, c).Checked = TFs(tr, tc)
                    Else
                        CBs(r, c).Checked = False
                    End If
                ElseIf GrdTyp = GridType.UpDown Then
                    ' Create gives up-down boxes the plain background only.
                    BkColr = BackColr
                    If tr < HighVal And tc < HighCol Then
                        UDs(r, c).Value = Vals(tr, tc)
                        UDs(r, c).Text = UDs(r, c).Value
                        If Colrs(tr, tc).ToArgb <> 0 Then
                            BkColr = Colrs(tr, tc)
                        End If
                        UDs(r, c).ForeColor = TxtColrs(tr, tc)
                    Else
                        UDs(r, c).Text = ""
                        UDs(r, c).ForeColor = Color.Black
                    End If
                    UDs(r, c).BackColor = BkColr
                End If
            Next c
        Next r
    End Sub
#End Region

End Class
