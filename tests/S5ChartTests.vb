Public Class S5ChartTests
    Private Shared Function NewTrade(PL As Double, MFE As Integer, MAE As Integer) As S5TradeAnalyzer.TradeClass.Trade
        Dim xtrade As New S5TradeAnalyzer.TradeClass.Trade
        xtrade.PL = PL
        xtrade.MFE = MFE
        xtrade.MAE = MAE
        Return xtrade
    End Function

    Private Shared Function Argb(PB As PictureBox, X As Integer, Y As Integer) As Integer
        Return CType(PB.Image, Bitmap).GetPixel(X, Y).ToArgb
    End Function

    <Fact>
    Public Sub DrawChartPutsBarsAboutTheZeroLineAndRunningPL()
        ' 200 x 100: zero line at y 50, 40 pixels for the largest value (12 ticks), so 10/3 pixels
        ' a tick; two slots of 90 pixels from x 10, bars 22 wide at 11, 33 and 55 into the slot.
        Dim PB As New PictureBox With {.Size = New Size(200, 100)}
        Dim Chart As New S5TradeAnalyzer.S5Chart.Chart(PB)
        Dim Trades As New S5TradeAnalyzer.TradeClass.TradeList
        Trades.TradeList.Add(NewTrade(10, 12, 3))
        Trades.TradeList.Add(NewTrade(-5, 2, 8))
        Chart.DrawChart(Trades)

        Assert.Equal(Color.Black.ToArgb, Argb(PB, 25, 46))      ' winner: gain 33 px above zero
        Assert.Equal(Color.White.ToArgb, Argb(PB, 25, 55))
        Assert.Equal(Color.LimeGreen.ToArgb, Argb(PB, 60, 45))  ' its MFE up
        Assert.Equal(Color.Red.ToArgb, Argb(PB, 75, 58))        ' its MAE (10 px) down
        Assert.Equal(Color.White.ToArgb, Argb(PB, 75, 64))
        Assert.Equal(Color.Black.ToArgb, Argb(PB, 120, 62))     ' loser: 17 px below zero
        Assert.Equal(Color.White.ToArgb, Argb(PB, 120, 45))
        ' Running P&L: from (10, 50) to (55, 17) to (145, 33); at x 100 it is near y 25.
        Dim Blue As Boolean = False
        For y As Integer = 22 To 28
            If Argb(PB, 100, y) = Color.Blue.ToArgb Then Blue = True
        Next
        Assert.True(Blue)

        Dim Before As Bitmap = CType(PB.Image.Clone, Bitmap)
        Trades.TradeList.Add(NewTrade(4, 6, 1))
        Chart.DrawChart(Trades)
        Dim Changed As Boolean = False
        For x As Integer = 0 To 199 Step 3
            For y As Integer = 0 To 99 Step 3
                If Before.GetPixel(x, y).ToArgb <> Argb(PB, x, y) Then Changed = True
            Next
        Next
        Assert.True(Changed)
    End Sub

    <Fact>
    Public Sub DrawChartOfNoTradesDrawsTheZeroLineOnly()
        Dim PB As New PictureBox With {.Size = New Size(100, 60)}
        Dim Chart As New S5TradeAnalyzer.S5Chart.Chart(PB)
        Chart.DrawChart(New S5TradeAnalyzer.TradeClass.TradeList)
        Assert.Equal(Color.DarkGray.ToArgb, Argb(PB, 50, 30))
        Assert.Equal(Color.White.ToArgb, Argb(PB, 50, 20))
    End Sub
End Class
