Namespace S5Chart
    ''' <summary>
    ''' Draws the day's trades into the Trade Summary's chart box, as the legend on the Chart tab
    ''' reads: per trade its gain/loss (black), MFE (lime green) and MAE (red) as bars in ticks about
    ''' a zero line, and the running P&amp;L (blue) as a line across the trades.
    ''' </summary>
    Public Class Chart
        Private PB As PictureBox
        Private Const C_Margin As Integer = 10

        Public Sub New(ByVal InPB As PictureBox)
            PB = InPB
        End Sub

        ''' <summary>
        ''' Redraws the whole chart at the box's current size. MFE goes up and MAE down from the zero
        ''' line, gain/loss up or down by its sign; the largest value fills the half height.
        ''' </summary>
        Public Sub DrawChart(ByVal Trades As TradeClass.TradeList)
            Dim Wid As Integer = System.Math.Max(PB.ClientSize.Width, 1)
            Dim Hgt As Integer = System.Math.Max(PB.ClientSize.Height, 1)
            Dim xbmp As New Bitmap(Wid, Hgt)
            Dim g As Graphics = Graphics.FromImage(xbmp)
            Dim xtrade As TradeClass.Trade
            Dim MaxVal As Double = 1
            Dim RunPL As Double = 0
            Dim count As Integer = 0
            Dim NumTrades As Integer = 0
            Dim ZeroY As Integer = Hgt \ 2

            If Trades IsNot Nothing Then
                NumTrades = Trades.TradeList.Count
                For Each xtrade In Trades.TradeList
                    RunPL = RunPL + xtrade.PL
                    MaxVal = System.Math.Max(MaxVal, System.Math.Abs(xtrade.PL))
                    MaxVal = System.Math.Max(MaxVal, System.Math.Abs(CDbl(xtrade.MFE)))
                    MaxVal = System.Math.Max(MaxVal, System.Math.Abs(CDbl(xtrade.MAE)))
                    MaxVal = System.Math.Max(MaxVal, System.Math.Abs(RunPL))
                Next
            End If

            Dim Scale As Double = System.Math.Max(ZeroY - C_Margin, 1) / MaxVal
            Dim SlotWid As Double = (Wid - 2 * C_Margin) / System.Math.Max(NumTrades, 1)
            Dim BarWid As Integer = System.Math.Max(CInt(SlotWid / 4), 1)

            g.Clear(Color.White)
            g.DrawLine(Pens.DarkGray, 0, ZeroY, Wid, ZeroY)

            If NumTrades > 0 Then
                Dim LastPt As New Point(C_Margin, ZeroY)
                Dim BluePen As New Pen(Color.Blue, 2)
                RunPL = 0
                For Each xtrade In Trades.TradeList
                    Dim SlotX As Integer = C_Margin + CInt(count * SlotWid)
                    DrawBar(g, Brushes.Black, SlotX + BarWid \ 2, BarWid, ZeroY, xtrade.PL * Scale)
                    DrawBar(g, Brushes.LimeGreen, SlotX + BarWid \ 2 + BarWid, BarWid, ZeroY, xtrade.MFE * Scale)
                    DrawBar(g, Brushes.Red, SlotX + BarWid \ 2 + 2 * BarWid, BarWid, ZeroY, -xtrade.MAE * Scale)

                    RunPL = RunPL + xtrade.PL
                    Dim NewPt As New Point(SlotX + CInt(SlotWid / 2), ZeroY - CInt(RunPL * Scale))
                    g.DrawLine(BluePen, LastPt, NewPt)
                    LastPt = NewPt
                    count = count + 1
                Next
                BluePen.Dispose()
            End If

            g.Dispose()
            If PB.Image IsNot Nothing Then PB.Image.Dispose()
            PB.Image = xbmp
        End Sub

        ''' <summary>
        ''' A bar from the zero line, up for a positive height in pixels and down for a negative one.
        ''' </summary>
        Private Sub DrawBar(ByVal g As Graphics, ByVal xbrush As Brush, ByVal X As Integer, ByVal BarWid As Integer,
                            ByVal ZeroY As Integer, ByVal PixHgt As Double)
            Dim Hgt As Integer = CInt(System.Math.Abs(PixHgt))
            If Hgt = 0 Then Exit Sub
            If PixHgt > 0 Then
                g.FillRectangle(xbrush, X, ZeroY - Hgt, BarWid, Hgt)
            Else
                g.FillRectangle(xbrush, X, ZeroY + 1, BarWid, Hgt)
            End If
        End Sub
    End Class
End Namespace
