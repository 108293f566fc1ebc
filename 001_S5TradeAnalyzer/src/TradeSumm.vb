' Shows a per-contract trade summary window that rebuilds round-trip trades from the account's
' order fills, measures each trade's excursions and timing, and shows them in a label grid, a set
' of open-position labels and a chart. NewAnalyzeTrades does the work. It gathers the fills for
' Sym, sorts them by time and splits any fill that flips the position. It then walks the fills to
' form trades, asking CalcCloseOpenPL for tick P&L at segment highs and lows supplied by the
' PeriodOHLC family, which merges second and minute bars. Its results land in the OpenTrade field
' and the commodity's Trades list, which DispOpen, DispGrid and ShowChart read, so on load and on
' every timer tick those three must run after it. Grid resizing, scrolling, CSV export and a raw
' order log hang off form events.
Imports LAGrid
Imports System.IO
Imports GF.Api
Imports GF.Api.Orders
Imports GF.Api.Orders.Fills
Imports GF.Api.Values
Imports GF.Api.Values.Orders
''' <summary>
''' Sym and MN must be set before the form loads, because Load at once looks Sym up in the commodity
''' and saved-market collections reached through MN and then runs the first analysis pass.
''' </summary>
Public Class TradeSumm
    ''' <summary>
    ''' Key for every lookup in MN.Comms.CommodityList and MN.SavedMkts.SavedMktList. When it is
    ''' missing from the commodity list, analysis, the grid, the chart and both exports do nothing.
    ''' </summary>
    Public Sym As String
    Public WithEvents MN As MainForm
    Private WithEvents SummGrid As LAGrid.LAGrid
    ''' <summary>
    ''' Column indices into SummGrid. C_Cols is the column count passed when the grid is built, so a
    ''' new column needs an index below it and C_Cols raised to match. DispGrid colours C_NUM
    ''' through C_TSB as one block, so the order of these values matters.
    ''' </summary>
    Private Const C_NUM As Short = 0
    Private Const C_TIME As Short = 1
    Private Const C_MFE As Short = 2
    Private Const C_MAE As Short = 3
    Private Const C_BSO As Short = 4
    Private Const C_MAXPOS As Short = 5
    Private Const C_TIT As Short = 6
    Private Const C_TSB As Short = 7
    Private Const C_GL As Short = 8
    Private Const C_RUNPL As Short = 9
    Private Const C_Cols As Short = 10
    ''' <summary>
    ''' Visible row count of the grid. It starts at 16 and DisplayEmptyGrid recomputes it from the
    ''' form layout whenever the form is resized, scrolled or the tab changes.
    ''' </summary>
    Private GridRows As Integer = 16
    Private VKChart As S5Chart.Chart
    ''' <summary>
    ''' Trade still open after the last fill, left by NewAnalyzeTrades and set to Nothing when the
    ''' fills end flat or the account changes. DispOpen blanks its labels whenever it is Nothing.
    ''' </summary>
    Private OpenTrade As TradeClass.Trade
    ''' <summary>
    ''' Set by BtnSave_Click so that the next NewAnalyzeTrades pass that finds fills writes its
    ''' fills and trades to the logger; that pass then clears it again.
    ''' </summary>
    Private LogAnalysis As Boolean = False

    ''' <summary>
    ''' One normalized fill. After mapping, Side holds only Buy or Sell, and PrevPosSW marks the
    ''' synthetic fill built from the carried-in position. Because this is a Structure, assigning an
    ''' element copies its values, which CalcCloseOpenPL relies on when it lowers quantities in its
    ''' own arrays.
    ''' </summary>
    Public Structure NewFillStruct
        Dim FillTime As DateTime
        Dim Side As GF.Api.Values.Orders.OrderSide
        Dim Qty As Integer
        Dim Price As Double
        Dim PrevPosSW As Boolean
    End Structure
    ''' <summary>
    ''' Result of CalcCloseOpenPL, in ticks. ClosePL comes from matched buy and sell quantities,
    ''' OpenPL from the unmatched rest marked at a test price, and CloseCount is the matched
    ''' quantity.
    ''' </summary>
    Public Structure PLStruct
        Dim ClosePL As Double
        Dim OpenPL As Double
        Dim CloseCount As Integer
    End Structure
    ''' <summary>
    ''' Bar summary over a time range. The builders start High at -999999 and Low at 999999, so an
    ''' empty range keeps those values, and callers compare against them to detect missing bar data.
    ''' </summary>
    Public Structure PeriodOHLCStruct
        Dim NumBars As Integer
        Dim FirstBarDtTm As DateTime
        Dim LastBarDtTm As DateTime
        Dim Open As Double
        Dim High As Double
        Dim Low As Double
        Dim Close As Double
    End Structure

    ''' <summary>
    ''' The order here matters. The grid is created before NewAnalyzeTrades and the display calls
    ''' that fill it, and VKChart must exist before ShowChart, which the timer also calls later.
    ''' </summary>
    Private Sub TradeSumm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' TSAlive stays true while a summary window is open for the contract; FormClosing sets it
        ' back to false.
        If MN.Comms.CommodityList.Contains(Sym) Then
            Dim xcomm As Commodity = CType(MN.Comms.CommodityList(Sym), Commodity)
            xcomm.TSAlive = True
            LblMkt.Text = "Contract: " + Sym + " - " + MN.MarketName(xcomm.GFContract)
            MN.Logger.logger("Trade summary started for market: " + xcomm.GFContract.Symbol)
            Me.Text = "CALBELIX Trade Analyzer - " + xcomm.Symbol
        End If

        ' An existing saved record puts the window back at its stored position. Otherwise a new
        ' record is made from the current position and persisted at once, so later timer ticks can
        ' find it and track moves.
        If MN.SavedMkts.SavedMktList.Contains(Sym) Then
            Dim CommSaved As SavedMktClass.SavedMkt = CType(MN.SavedMkts.SavedMktList(Sym), SavedMktClass.SavedMkt)
            CommSaved.LastShownDate = Now
            Me.Location = New Point(CommSaved.LocX, CommSaved.Locy)
        Else
            Dim CommSaved As New SavedMktClass.SavedMkt
            CommSaved.Symbol = Sym
            CommSaved.LastShownDate = Now
            CommSaved.LocX = Me.Location.X
            CommSaved.Locy = Me.Location.Y
            MN.SavedMkts.Add(CommSaved)
            MN.SavedMkts.SaveOffMkts()
        End If

        ' The grid is sized to GridRows visible rows and C_Cols columns inside GroupBox1. Rows
        ' start at y=60, the same origin DisplayEmptyGrid uses when it rebuilds the grid after a
        ' resize.
        SummGrid = New LAGrid.LAGrid(Me.GroupBox1, LAGrid.LAGrid.GridType.Label, GridRows, C_Cols)
        SummGrid.HeaderTexts(C_NUM) = "Trade No."
        SummGrid.HeaderTexts(C_TIME) = "Time"
        SummGrid.HeaderTexts(C_MFE) = "MFE"
        SummGrid.HeaderTexts(C_MAE) = "MAE"
        SummGrid.HeaderTexts(C_BSO) = "BSO"
        SummGrid.HeaderTexts(C_MAXPOS) = "Max" + vbLf + "Pos"
        SummGrid.HeaderTexts(C_TIT) = "TIT"
        SummGrid.HeaderTexts(C_TSB) = "TSB"
        SummGrid.HeaderTexts(C_GL) = "Gain/Loss"
        SummGrid.HeaderTexts(C_RUNPL) = "Running P&L"

        SummGrid.ColWidths(C_NUM) = 60
        SummGrid.ColWidths(C_TIME) = 60
        SummGrid.ColWidths(C_GL) = 60
        SummGrid.ColWidths(C_MFE) = 40
        SummGrid.ColWidths(C_MAE) = 40
        SummGrid.ColWidths(C_BSO) = 40
        SummGrid.ColWidths(C_MAXPOS) = 40
        SummGrid.ColWidths(C_TIT) = 60
        SummGrid.ColWidths(C_TSB) = 60
        SummGrid.ColWidths(C_RUNPL) = 65

        SummGrid.AlternateColors = True
        SummGrid.BoldFont = False
        SummGrid.Create(New Point(2, 60))
        SummGrid.CreateHeader(New Point(2, 35), SystemColors.ControlText)
        SummGrid.DisplayHeaders()

        ' The first analysis fills OpenTrade and the commodity's Trades list. DispOpen and
        ' DispGrid only read those, so they must follow it.
        NewAnalyzeTrades()
        DispOpen()
        DispGrid()

        ' create and initialize chart
        VKChart = New S5Chart.Chart(Me.PBChart)
        ShowChart()

        LblCopy.Text = "Copyright " + Chr(169) + " Contoso Ltd. All rights reserved."
    End Sub

    ''' <summary>
    ''' Marks the contract as no longer shown and persists the saved markets, so the position last
    ''' recorded by the timer survives until the next Load.
    ''' </summary>
    Private Sub TradeSumm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        If MN.Comms.CommodityList.Contains(Sym) Then
            Dim xcomm As Commodity = CType(MN.Comms.CommodityList(Sym), Commodity)
            xcomm.TSAlive = False
            MN.Logger.logger("Trade summary ending for market: " + xcomm.GFContract.Symbol)
        End If
        ' end market
        If MN.SavedMkts.SavedMktList.Contains(Sym) Then
            ' The entry stays, so the next Load for this symbol puts the form back where it was.
            MN.SavedMkts.SaveOffMkts()
        End If
    End Sub

    ''' <summary>
    ''' Closing from here runs FormClosing, so the contract flag and the saved position are handled
    ''' the same way as when the user closes the window.
    ''' </summary>
    Private Sub MN_TSShutdown() Handles MN.TSShutdown
        MN.Logger.logger("Trade Summary -- shutting down due to main program request")
        Me.Close()
    End Sub
    ''' <summary>
    ''' A new account: the Daily grid and the open trade start afresh for the next refresh.
    ''' </summary>
    Private Sub MN_AccountChanged() Handles MN.AccountChanged
        SummGrid.Clear()
        OpenTrade = Nothing
    End Sub
    ''' <summary>
    ''' Each tick rebuilds everything from scratch: fills are re-read and trades recomputed, so no
    ''' trade state carries across ticks except through the commodity and OpenTrade. The window
    ''' position is written only in Normal state and only when it differs from the stored one, so a
    ''' still window causes no file write.
    ''' </summary>
    Private Sub MN_TimerPop() Handles MN.TimerPop
        NewAnalyzeTrades()
        DispOpen()
        DispGrid()
        ShowChart()

        If Me.WindowState = FormWindowState.Normal Then
            If MN.SavedMkts.SavedMktList.Contains(Me.Sym) Then
                Dim CommSaved As SavedMktClass.SavedMkt = CType(MN.SavedMkts.SavedMktList(Me.Sym), SavedMktClass.SavedMkt)
                If Me.Location.X <> CommSaved.LocX Or Me.Location.Y <> CommSaved.Locy Then
                    CommSaved.LocX = Me.Location.X
                    CommSaved.Locy = Me.Location.Y
                    MN.SavedMkts.SaveOffMkts()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows the open trade from the last analysis pass. TheoAvg is printed with PriceFormat
    ''' decimals when PriceFormat is zero or more, and through the contract's own price formatter
    ''' otherwise. If the contract is not listed, the value's default string is used. Time in trade
    ''' is measured from StartTime to now, so it advances on every refresh.
    ''' </summary>
    Public Sub DispOpen()
        If OpenTrade Is Nothing Then
            LblTheo.Visible = False
            LblTheo.Text = ""
            LblPos.Text = ""
            LblMFE.Text = ""
            LblMAE.Text = ""
            LblBSO.Text = ""
            LblTIT.Text = ""
        Else
            Dim TheoStr As String = OpenTrade.TheoAvg
            If MN.Comms.CommodityList.Contains(Sym) Then
                Dim xcomm As Commodity = CType(MN.Comms.CommodityList(Sym), Commodity)
                If xcomm.GFContract.PriceFormat >= 0 Then
                    TheoStr = OpenTrade.TheoAvg.ToString("F" & xcomm.GFContract.PriceFormat)
                Else
                    TheoStr = xcomm.GFContract.PriceToString(OpenTrade.TheoAvg)
                End If
            End If
            LblTheo.Visible = True
            LblTheo.Text = TheoStr
            LblPos.Text = OpenTrade.OpenPos

            If OpenTrade.Side = TradeClass.Trade.BuySell.Buy Then
                LblMFE.Text = OpenTrade.MFE
                LblMAE.Text = OpenTrade.MAE
            Else
                LblMFE.Text = OpenTrade.MFE
                LblMAE.Text = OpenTrade.MAE
            End If
            LblBSO.Text = OpenTrade.BSO
            Dim tsTime As TimeSpan = Now - OpenTrade.StartTime
            LblTIT.Text = tsTime.Hours.ToString("D2") + ":" + tsTime.Minutes.ToString("D2") + ":" + tsTime.Seconds.ToString("D2")
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds all trades for Sym from a fill array in three passes: collect and time-sort, split
    ''' position flips, then walk the fills as a running signed position. A trade starts when the
    ''' position leaves zero and ends when it returns to zero. Within a trade, every position change
    ''' starts a new segment. At each fill, the high and low since LastSegStartTime are priced
    ''' through CalcCloseOpenPL to raise MFE and MAE, which only grow while the trade is open.
    ''' Results go to xcomm.Trades and OpenTrade; no local survives between calls.
    ''' </summary>
    Public Sub NewAnalyzeTrades()
        Dim LastSegPos As Integer
        Dim count As Integer
        Dim idx2 As Integer
        Dim i As Integer
        Dim this_order As GF.Api.Orders.IOrder
        Dim xfill As GF.Api.Orders.Fills.IFill
        Dim GFFills As NewFillStruct()
        Dim xcomm As Commodity
        Dim tstruct As NewFillStruct
        Dim NewFills As NewFillStruct()
        Dim ordside As GF.Api.Values.Orders.OrderSide
        Dim xhrs As TimeSpan
        Dim tz As TimeZone = TimeZone.CurrentTimeZone
        Dim NewPos As Integer
        Dim posflipsw As Boolean
        Dim xpl As PLStruct
        Dim xtrade As TradeClass.Trade
        Dim xpos As Integer
        Dim xfillprice As Double
        Dim xfilltime As DateTime = DateTime.MinValue
        Dim xdimtrades As TradeClass.TradeList = New TradeClass.TradeList
        Dim tnewpos As Integer = 0
        Dim runningtotcost As Double = 0
        Dim runningtotqty As Integer = 0
        Dim LastSegBSO As Integer = 0
        Dim LastSegMFE As Integer
        Dim LastSegMAE As Integer
        Dim xlastsegpl As PLStruct
        Dim LastSegHigh As Double
        Dim LastSegLow As Double

        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)
            ' A non-zero carried-in position becomes a synthetic first fill at the previous entry
            ' price with time MinValue, so the time sort keeps it ahead of real fills and it opens
            ' the first trade. The sign of PrevPos picks the side: -3 becomes a Sell of 3.
            If xcomm.PrevPos <> 0 Then
                If GFFills Is Nothing Then
                    count = 0
                    ReDim GFFills(0)
                Else
                    count = GFFills.Length
                    ReDim Preserve GFFills(count)
                End If
                With GFFills(0)
                    .FillTime = DateTime.MinValue
                    .PrevPosSW = True
                    .Price = xcomm.PrevEntryPrice
                    If xcomm.PrevPos > 0 Then
                        .Side = Values.Orders.OrderSide.Buy
                    Else
                        .Side = Values.Orders.OrderSide.Sell
                    End If
                    .Qty = System.Math.Abs(xcomm.PrevPos)
                End With
            End If

            ' get the history from when the contract is added
            For Each this_order In MN.Ords

                ' Only handle the selected account
                If this_order.Account.ToString = MN.GFAccount.ToString Then

                    ' Only handle selected contract
                    If this_order.Contract.Symbol = xcomm.Symbol Then

                        ' Only orders with no sub-orders contribute fills; an order that has
                        ' sub-orders adds nothing of its own.
                        If this_order.SubOrders.Count = 0 Then

                            ordside = this_order.Side

                            For Each xfill In this_order.Fills

                                If GFFills Is Nothing Then
                                    count = 0
                                    ReDim GFFills(0)
                                Else
                                    count = GFFills.Length
                                    ReDim Preserve GFFills(count)
                                End If

                                GFFills(count) = New NewFillStruct

                                ' Requests second bars for the minute of the raw fill timestamp,
                                ' before the local offset below is added. RequestSecondData skips
                                ' any symbol and minute already requested.
                                RequestSecondData(xcomm, xfill.Timestamp)

                                ' The whole local UTC offset at that instant is applied, minutes
                                ' included, as GFAPI does for intraday bars.
                                xhrs = tz.GetUtcOffset(xfill.Timestamp)

                                GFFills(count).FillTime = xfill.Timestamp.Add(xhrs)

                                GFFills(count).Price = xfill.Price
                                GFFills(count).Qty = xfill.Quantity
                                GFFills(count).PrevPosSW = False

                                ' Sides collapse to two values so the later passes only test Buy
                                ' against not-Buy: CoverShort counts as Buy and SellShort as Sell.
                                Select Case ordside
                                    Case Values.Orders.OrderSide.Buy
                                        GFFills(count).Side = Values.Orders.OrderSide.Buy
                                    Case Values.Orders.OrderSide.CoverShort
                                        GFFills(count).Side = Values.Orders.OrderSide.Buy
                                    Case Values.Orders.OrderSide.Sell
                                        GFFills(count).Side = Values.Orders.OrderSide.Sell
                                    Case Values.Orders.OrderSide.SellShort
                                        GFFills(count).Side = Values.Orders.OrderSide.Sell
                                End Select

                            Next
                        End If
                    End If
                End If
            Next

            ' sort the fills
            If Not GFFills Is Nothing Then
                ' Bubble sort, ascending by FillTime. Swapping only on strictly greater keeps
                ' fills with equal times in the order they were read. idx2 shrinks by one each
                ' pass because the latest remaining fill has already settled at the end.
                If GFFills.Length > 1 Then
                    idx2 = GFFills.Length - 2
                    For i = 0 To GFFills.Length - 2
                        For count = 0 To idx2
                            If GFFills(count).FillTime > GFFills(count + 1).FillTime Then
                                tstruct = GFFills(count)
                                GFFills(count) = GFFills(count + 1)
                                GFFills(count + 1) = tstruct
                            End If
                        Next
                        idx2 = idx2 - 1
                    Next
                End If
            End If

            ' convert fill inversions into opposing fills
            If Not GFFills Is Nothing Then
                ' Walks the sorted fills with a running signed position. A fill that takes the
                ' position across zero is cut in two. The first part keeps the fill's time, side
                ' and price, with quantity equal to the old position, and closes it; a copy
                ' carries the rest and opens the new side. Example: long 2 then Sell 5 gives
                ' NewPos -3, so a Sell 2 and a Sell 3 are emitted with the same time and price.
                LastSegPos = 0
                count = 0
                For i = 0 To GFFills.Length - 1
                    ' Buy fills add to the position, sell fills subtract
                    If GFFills(i).Side = Values.Orders.OrderSide.Buy Then
                        NewPos = LastSegPos + GFFills(i).Qty
                    Else
                        NewPos = LastSegPos - GFFills(i).Qty
                    End If

                    If NewPos = 0 Then   ' Going into position zero contained -- no flip
                        posflipsw = False
                    Else
                        If LastSegPos > 0 And NewPos > 0 Then      ' Same sign in both cases -- no flip
                            posflipsw = False
                        End If
                        If LastSegPos < 0 And NewPos < 0 Then
                            posflipsw = False
                        End If
                        If LastSegPos > 0 And NewPos < 0 Then
                            GFFills(i).Qty = System.Math.Abs(LastSegPos)
                            posflipsw = True       ' Different signs -- Inversion
                        End If
                    End If

                    If LastSegPos < 0 And NewPos > 0 Then
                        GFFills(i).Qty = System.Math.Abs(LastSegPos)
                        posflipsw = True       ' Different signs -- Inversion
                    End If

                    ' No inversion -- Add fill as is
                    If posflipsw = False Then
                        If NewFills Is Nothing Then
                            count = 0
                            ReDim NewFills(0)
                        Else
                            count = NewFills.Length
                            ReDim Preserve NewFills(count)
                        End If
                        NewFills(count) = GFFills(i)

                    Else
                        If NewFills Is Nothing Then
                            count = 0
                            ReDim NewFills(0)
                        Else
                            count = NewFills.Length
                            ReDim Preserve NewFills(count)
                        End If
                        NewFills(count) = GFFills(i)

                        If NewFills Is Nothing Then
                            count = 0
                            ReDim NewFills(0)
                        Else
                            count = NewFills.Length
                            ReDim Preserve NewFills(count)
                        End If
                        NewFills(count) = New NewFillStruct

                        ' Create a second fill in the order direction that opens the new position
                        NewFills(count) = NewFills(count - 1)
                        NewFills(count).Qty = System.Math.Abs(NewPos)
                    End If

                    ' Set last segment position
                    LastSegPos = NewPos
                Next
                ' Plug in fills with order-sliced fills
                GFFills = NewFills
            End If

            ' Analyzing found trades
            If LogAnalysis Then
                ' Runs only when LogAnalysis is set, and shows the fills after the flip split,
                ' which is exactly what the trade pass below consumes.
                MN.Logger.logger("*** Logging analysis for market: " + xcomm.Symbol)
                MN.Logger.logger("Previous position: " + xcomm.PrevPos.ToString + ", Previous entry price: " + xcomm.PrevEntryPrice.ToString)
                If Not GFFills Is Nothing Then
                    For idx2 = 0 To GFFills.Length - 1
                        MN.Logger.logger("Fill: Time: " + GFFills(idx2).FillTime.ToString + ", Side: " + GFFills(idx2).Side.ToString + ", Qty: " + GFFills(idx2).Qty.ToString + ", Price: " + GFFills(idx2).Price.ToString)
                    Next
                End If
            End If

            ' Analyze for round-trip trades
            NewPos = 0
            ' Second pass. tnewpos numbers trades from 1 in fill order, and xtrade holds the trade
            ' in progress until the position returns to zero.
            LastSegPos = 0
            If Not GFFills Is Nothing Then
                For idx2 = 0 To GFFills.Length - 1
                    ' New trades always start with a flat position
                    If LastSegPos = 0 Then
                        xtrade = New TradeClass.Trade
                        tnewpos = tnewpos + 1
                        xtrade.TradeNum = tnewpos
                        ' FirstFill is the index from which every CalcCloseOpenPL call for this
                        ' trade starts, so each P&L figure covers the whole trade so far, not only
                        ' the current segment.
                        xtrade.FirstFill = idx2
                        xtrade.Symbol = xcomm.Symbol

                        xtrade.EntryPrice = GFFills(idx2).Price

                        xfillprice = 0
                        xpos = 0

                        runningtotcost = 0
                        runningtotqty = 0

                        ' Initialize some trade values, such as current MFE and MAE values
                        xtrade.MaxPos = 0
                        xtrade.BSO = 0
                        xtrade.MFE = 0
                        xtrade.MAE = 0

                        ' Get new trade time values
                        xtrade.StartTime = GFFills(idx2).FillTime
                        xtrade.LastSegStartTime = GFFills(idx2).FillTime        ' Initialize last segement start time
                        xtrade.PrevPosTrade = GFFills(idx2).PrevPosSW

                        ' Calcuklate TSB time for the trade
                        If xfilltime <> DateTime.MinValue Then
                            ' TSB is the gap from the end of the previous closed trade to this
                            ' start. The first trade, and any trade before which none closed, gets
                            ' zero.
                            xtrade.TSB = xtrade.StartTime - xfilltime
                        Else
                            xtrade.TSB = New TimeSpan(0, 0, 0)
                        End If

                        ' Calculate theoretical average price for the trade so far
                        If GFFills(idx2).Side = Values.Orders.OrderSide.Buy Then
                            ' runningtotcost and runningtotqty are signed (buys positive, sells
                            ' negative) and include reducing fills, so TheoAvg is net cost over
                            ' net quantity. Example: Buy 2 at 100 then Sell 1 at 101 gives (200 -
                            ' 101) / 1 = 99.
                            LastSegPos = GFFills(idx2).Qty
                            xtrade.Side = TradeClass.Trade.BuySell.Buy
                            runningtotcost = runningtotcost + GFFills(idx2).Qty * GFFills(idx2).Price
                            runningtotqty = runningtotqty + GFFills(idx2).Qty
                        Else
                            LastSegPos = -GFFills(idx2).Qty
                            xtrade.Side = TradeClass.Trade.BuySell.Sell
                            runningtotcost = runningtotcost - GFFills(idx2).Qty * GFFills(idx2).Price
                            runningtotqty = runningtotqty - GFFills(idx2).Qty
                        End If

                        ' Record position and max position for the trade so far
                        xtrade.OpenPos = LastSegPos
                        ' MaxPos keeps its sign while the comparison uses absolute size, so a
                        ' short trade's MaxPos is negative; DispGrid picks the row colour from
                        ' that sign.
                        If System.Math.Abs(LastSegPos) > System.Math.Abs(xtrade.MaxPos) Then xtrade.MaxPos = LastSegPos

                        ' Calculate average fill price for the trade so far
                        xpos = xpos + GFFills(idx2).Qty
                        ' xpos and xfillprice count only fills that open or add to the position,
                        ' so xfillprice / xpos is the average entry used for BSO and
                        ' AvgEntryPrice.
                        xfillprice = xfillprice + GFFills(idx2).Qty * GFFills(idx2).Price
                    Else
                        ' Not a new trade, but do things similar to the trade started case
                        If GFFills(idx2).Side = Values.Orders.OrderSide.Buy Then NewPos = LastSegPos + GFFills(idx2).Qty
                        If GFFills(idx2).Side <> Values.Orders.OrderSide.Buy Then NewPos = LastSegPos - GFFills(idx2).Qty


                        ' Position returning to zero
                        If NewPos = 0 Then
                            xtrade.LastFill = idx2
                            xtrade.EndTime = GFFills(idx2).FillTime

                            ' If position returned to zero, handle ending of a trade
                            ' Determine trade time in trade
                            xtrade.TIT = GFFills(idx2).FillTime - xtrade.StartTime

                            ' Calculate MAE and MFE based on segment high and low prices in the last trade segment
                            If GFFills(idx2).Side = Values.Orders.OrderSide.Sell Then
                                ' Long to flat closeout
                                LastSegHigh = CalcSegHigh(xtrade.LastSegStartTime, xtrade.EndTime)
                                ' The fill range stops at idx2 - 1, so the P&L is for the position
                                ' held during the segment, before this closing fill. For a long,
                                ' the segment high gives the best mark (MFE) and the low the worst
                                ' (MAE, negated so adverse moves come out positive). Example: one
                                ' long at 100, a high of 101 and tick size 0.25 give OpenPL 4, so
                                ' MFE becomes at least 4.
                                xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegHigh)
                                LastSegMFE = CInt(xlastsegpl.ClosePL + xlastsegpl.OpenPL)
                                xtrade.MFE = System.Math.Max(xtrade.MFE, LastSegMFE)

                                LastSegLow = CalcSegLow(xtrade.LastSegStartTime, xtrade.EndTime)
                                xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegLow)
                                LastSegMAE = CInt(-(xlastsegpl.ClosePL + xlastsegpl.OpenPL))
                                xtrade.MAE = System.Math.Max(xtrade.MAE, LastSegMAE)

                                ' Handle best scale out
                                LastSegBSO = CInt(((GFFills(idx2).Price - xfillprice / xpos) / xcomm.GFContract.TickSize))
                                If LastSegBSO > xtrade.BSO Then
                                    xtrade.BSO = LastSegBSO
                                End If
                            Else
                                ' Closing a short: the roles swap, with the segment low as the
                                ' favourable mark for MFE and the high as the adverse mark for
                                ' MAE.
                                LastSegLow = CalcSegLow(xtrade.LastSegStartTime, xtrade.EndTime)
                                xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegLow)
                                LastSegMFE = CInt(xlastsegpl.ClosePL + xlastsegpl.OpenPL)
                                xtrade.MFE = System.Math.Max(xtrade.MFE, LastSegMFE)

                                LastSegHigh = CalcSegHigh(xtrade.LastSegStartTime, xtrade.EndTime)
                                xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegHigh)
                                LastSegMAE = CInt(-(xlastsegpl.ClosePL + xlastsegpl.OpenPL))
                                xtrade.MAE = System.Math.Max(xtrade.MAE, LastSegMAE)

                                ' Handle best scale out
                                LastSegBSO = CInt(((xfillprice / xpos - GFFills(idx2).Price) / xcomm.GFContract.TickSize))
                                If LastSegBSO > xtrade.BSO Then
                                    xtrade.BSO = LastSegBSO
                                End If
                            End If

                            ' Get total points gain / loss for the trade
                            xpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, xtrade.LastFill, -999999)
                            ' Passing the -999999 marker as the test price skips open P&L, so PL
                            ' is the closed P&L in ticks over every fill from FirstFill to
                            ' LastFill, then rounded.
                            xtrade.PL = xpl.ClosePL

                            xtrade.PL = System.Math.Round(xtrade.PL)

                            ' If MFE/MAE go negative, then fill in with the P/L value
                            If xtrade.PL > 0 And xtrade.PL > xtrade.MFE Then
                                xtrade.MFE = CInt(System.Math.Round(xtrade.PL))
                            End If
                            If xtrade.PL < 0 And System.Math.Abs(xtrade.PL) > xtrade.MAE Then
                                xtrade.MAE = CInt(System.Math.Round(System.Math.Abs(xtrade.PL)))
                            End If

                            ' Add trade to trade list
                            If xtrade.PrevPosTrade = True Then
                                ' A trade opened by the carried-in position starts at
                                ' DateTime.MinValue, so its MFE, MAE, time in trade and TSB are
                                ' zeroed and only its P&L is reported.
                                xtrade.MFE = 0
                                xtrade.MAE = 0
                                xtrade.TIT = New TimeSpan(0)
                                xtrade.TSB = New TimeSpan(0)
                            End If
                            xdimtrades.TradeList.Add(xtrade)

                            ' Record the time for the end of this trade
                            xfilltime = GFFills(idx2).FillTime

                            ' Kill off this trade -- position is zero, so throw it out
                            xtrade = Nothing
                            ' Setting LastSegPos back to zero makes the next fill open a new
                            ' trade.
                            LastSegPos = NewPos

                            ' Position is not zero
                        Else
                            ' Position stays long
                            If LastSegPos > 0 And NewPos > 0 Then
                                ' Handle buying more
                                If GFFills(idx2).Side = Values.Orders.OrderSide.Buy Then
                                    ' Adding to a long: the fill joins the entry average. The MFE
                                    ' and MAE check below still uses fills up to idx2 - 1, so it
                                    ' scores the segment ending at this fill with the size held
                                    ' before it.
                                    xpos = xpos + GFFills(idx2).Qty
                                    xfillprice = xfillprice + GFFills(idx2).Qty * GFFills(idx2).Price
                                    runningtotcost = runningtotcost + GFFills(idx2).Qty * GFFills(idx2).Price
                                    runningtotqty = runningtotqty + GFFills(idx2).Qty

                                    ' Calculate MFE and MAE based on segment high and low prices in the last trade segment
                                    LastSegHigh = CalcSegHigh(xtrade.LastSegStartTime, GFFills(idx2).FillTime)
                                    xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegHigh)
                                    LastSegMFE = CInt(xlastsegpl.ClosePL + xlastsegpl.OpenPL)
                                    xtrade.MFE = System.Math.Max(xtrade.MFE, LastSegMFE)

                                    LastSegLow = CalcSegLow(xtrade.LastSegStartTime, GFFills(idx2).FillTime)
                                    xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegLow)
                                    LastSegMAE = CInt(-(xlastsegpl.ClosePL + xlastsegpl.OpenPL))
                                    xtrade.MAE = System.Math.Max(xtrade.MAE, LastSegMAE)
                                Else
                                    ' Reducing a long without closing it: BSO compares this
                                    ' partial exit with the entry average, and net cost and net
                                    ' quantity drop by the exit.
                                    LastSegBSO = CInt(((GFFills(idx2).Price - xfillprice / xpos) / xcomm.GFContract.TickSize))
                                    If LastSegBSO > xtrade.BSO Then
                                        xtrade.BSO = LastSegBSO
                                    End If
                                    runningtotcost = runningtotcost - GFFills(idx2).Qty * GFFills(idx2).Price
                                    runningtotqty = runningtotqty - GFFills(idx2).Qty

                                    ' Calculate MFE and MAE based on segment high and low prices in the last trade segment
                                    LastSegHigh = CalcSegHigh(xtrade.LastSegStartTime, GFFills(idx2).FillTime)
                                    xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegHigh)
                                    LastSegMFE = CInt(xlastsegpl.ClosePL + xlastsegpl.OpenPL)
                                    xtrade.MFE = System.Math.Max(xtrade.MFE, LastSegMFE)

                                    LastSegLow = CalcSegLow(xtrade.LastSegStartTime, GFFills(idx2).FillTime)
                                    xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegLow)
                                    LastSegMAE = CInt(-(xlastsegpl.ClosePL + xlastsegpl.OpenPL))
                                    xtrade.MAE = System.Math.Max(xtrade.MAE, LastSegMAE)
                                End If

                                ' Start a new segment of the long trade
                                xtrade.LastSegStartTime = GFFills(idx2).FillTime  ' Reset last segment start time
                                ' Every position change, whether adding or reducing, starts a new
                                ' segment at this fill time, so the next high and low lookup
                                ' covers only the time since.
                                LastSegPos = NewPos
                                xtrade.OpenPos = LastSegPos
                                If System.Math.Abs(LastSegPos) > System.Math.Abs(xtrade.MaxPos) Then
                                    xtrade.MaxPos = LastSegPos
                                End If

                                ' Position stays short
                            ElseIf LastSegPos < 0 And NewPos < 0 Then
                                ' Handle selling -- adding to a short position
                                If GFFills(idx2).Side = Values.Orders.OrderSide.Sell Then
                                    ' Mirrors the long branch. Sells add to xpos and to the entry
                                    ' average, while net cost and net quantity move further
                                    ' negative.
                                    xpos = xpos + GFFills(idx2).Qty
                                    xfillprice = xfillprice + GFFills(idx2).Qty * GFFills(idx2).Price
                                    runningtotcost = runningtotcost - GFFills(idx2).Qty * GFFills(idx2).Price
                                    runningtotqty = runningtotqty - GFFills(idx2).Qty

                                    ' Calculate MFE and MAE based on segment high and low prices in the last trade segment
                                    LastSegLow = CalcSegLow(xtrade.LastSegStartTime, GFFills(idx2).FillTime)
                                    xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegLow)
                                    LastSegMFE = CInt(xlastsegpl.ClosePL + xlastsegpl.OpenPL)
                                    xtrade.MFE = System.Math.Max(xtrade.MFE, LastSegMFE)

                                    LastSegHigh = CalcSegHigh(xtrade.LastSegStartTime, GFFills(idx2).FillTime)
                                    xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegHigh)
                                    LastSegMAE = CInt(-(xlastsegpl.ClosePL + xlastsegpl.OpenPL))
                                    xtrade.MAE = System.Math.Max(xtrade.MAE, LastSegMAE)
                                Else
                                    ' Covering part of a short: BSO is the entry average minus
                                    ' this buy price, in ticks.
                                    LastSegBSO = CInt(((xfillprice / xpos - GFFills(idx2).Price) / xcomm.GFContract.TickSize))
                                    If LastSegBSO > xtrade.BSO Then
                                        xtrade.BSO = LastSegBSO
                                    End If
                                    runningtotcost = runningtotcost + GFFills(idx2).Qty * GFFills(idx2).Price
                                    runningtotqty = runningtotqty + GFFills(idx2).Qty

                                    ' Calculate MFE and MAE based on segment high and low prices in the last trade segment
                                    LastSegLow = CalcSegLow(xtrade.LastSegStartTime, GFFills(idx2).FillTime)
                                    xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegLow)
                                    LastSegMFE = CInt(xlastsegpl.ClosePL + xlastsegpl.OpenPL)
                                    xtrade.MFE = System.Math.Max(xtrade.MFE, LastSegMFE)

                                    LastSegHigh = CalcSegHigh(xtrade.LastSegStartTime, GFFills(idx2).FillTime)
                                    xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegHigh)
                                    LastSegMAE = CInt(-(xlastsegpl.ClosePL + xlastsegpl.OpenPL))
                                    xtrade.MAE = System.Math.Max(xtrade.MAE, LastSegMAE)
                                End If


                                ' Start a new segment of the short trade
                                xtrade.LastSegStartTime = GFFills(idx2).FillTime  ' Reset last segment start time
                                LastSegPos = NewPos
                                xtrade.OpenPos = LastSegPos
                                If System.Math.Abs(LastSegPos) > System.Math.Abs(xtrade.MaxPos) Then
                                    xtrade.MaxPos = LastSegPos
                                End If
                            End If       ' Position direction check
                        End If       ' Position zero check
                    End If       ' New trade check
                Next
                ' The commodity's trade list is replaced whole on each pass. DispGrid, ShowChart
                ' and the CSV export read this list, not the local one.
                xcomm.Trades = xdimtrades

                ' Record an open trade, if it exists

                If xtrade Is Nothing Then    ' No open trade at the end loop iteration
                    ' Ending flat leaves no open trade, so DispOpen will blank its labels.
                    OpenTrade = Nothing
                Else    ' Handle addditional processing with an open trade

                    If xpos > 0 Then
                        xtrade.AvgEntryPrice = xfillprice / xpos
                    End If

                    ' Calculate theoretical average price
                    xtrade.TheoAvg = 0
                    ' Net quantity equals the signed open position, so it is non-zero whenever a
                    ' trade remains open. TheoAvg stays zero only when it is not.
                    If runningtotqty <> 0 Then
                        xtrade.TheoAvg = runningtotcost / runningtotqty
                    End If

                    ' Calculate MFE and MAE based on segment high and low prices in the last trade segment
                    If xtrade.Side = TradeClass.Trade.BuySell.Buy Then
                        ' The open trade's last segment runs up to now. After the For loop, idx2
                        ' equals GFFills.Length, so idx2 - 1 is the last fill, and the whole open
                        ' position is marked at the segment high and low.
                        LastSegHigh = CalcSegHighToNow(xtrade.LastSegStartTime)
                        xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegHigh)
                        LastSegMFE = CInt(xlastsegpl.ClosePL + xlastsegpl.OpenPL)
                        xtrade.MFE = System.Math.Max(xtrade.MFE, LastSegMFE)

                        LastSegLow = CalcSegLowToNow(xtrade.LastSegStartTime)
                        xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegLow)
                        LastSegMAE = CInt(-(xlastsegpl.ClosePL + xlastsegpl.OpenPL))
                        xtrade.MAE = System.Math.Max(xtrade.MAE, LastSegMAE)
                    Else
                        LastSegLow = CalcSegLowToNow(xtrade.LastSegStartTime)
                        xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegLow)
                        LastSegMFE = CInt(xlastsegpl.ClosePL + xlastsegpl.OpenPL)
                        xtrade.MFE = System.Math.Max(xtrade.MFE, LastSegMFE)

                        LastSegHigh = CalcSegHighToNow(xtrade.LastSegStartTime)
                        xlastsegpl = CalcCloseOpenPL(GFFills, xtrade.FirstFill, idx2 - 1, LastSegHigh)
                        LastSegMAE = CInt(-(xlastsegpl.ClosePL + xlastsegpl.OpenPL))
                        xtrade.MAE = System.Math.Max(xtrade.MAE, LastSegMAE)
                    End If

                    ' DispOpen reads this trade. It was never added to xdimtrades, which holds
                    ' closed trades only.
                    OpenTrade = xtrade
                End If

                ' Analyzing found trades
                If LogAnalysis Then
                    ' Reuses xtrade as the loop variable; the open trade is already stored in
                    ' OpenTrade, so nothing is lost.
                    For Each xtrade In xdimtrades.TradeList
                        MN.Logger.logger("Trade: " + xtrade.TradeNum.ToString + ", Symbol: " + xtrade.Symbol + ", Start Time: " + xtrade.StartTime.ToString + ", End Time: " + CStr(xtrade.EndTime) + ", Side: " + xtrade.Side.ToString)
                        MN.Logger.logger("Trade: " + xtrade.TradeNum.ToString + ", Prev Pos: " + xtrade.PrevPosTrade.ToString + ", Entry price: " + xtrade.EntryPrice.ToString + ", MFE: " + xtrade.MFE.ToString + ", MAE: " + xtrade.MAE.ToString + ", Max Pos: " + xtrade.MaxPos.ToString + ", P/L: " + xtrade.PL.ToString)
                        MN.Logger.logger("Trade: " + xtrade.TradeNum.ToString + ", TIT: " + xtrade.TIT.Hours.ToString("D2") + ":" + xtrade.TIT.Minutes.ToString("D2") + ":" + xtrade.TIT.Seconds.ToString("D2") + ", TSB: " + xtrade.TSB.Hours.ToString("D2") + ":" + xtrade.TSB.Minutes.ToString("D2") + ":" + xtrade.TSB.Seconds.ToString("D2"))
                    Next

                    If Not OpenTrade Is Nothing Then
                        MN.Logger.logger("Open Trade: " + tnewpos.ToString + ", Symbol: " + OpenTrade.Symbol + ", Start Time: " + OpenTrade.StartTime.ToString + ", End Time: " + CStr(OpenTrade.EndTime) + ", Side: " + OpenTrade.Side.ToString)
                        MN.Logger.logger("Open Trade: " + tnewpos.ToString + ", Prev Pos: " + OpenTrade.PrevPosTrade.ToString + ", Entry price: " + OpenTrade.EntryPrice.ToString + ", MFE: " + OpenTrade.MFE.ToString + ", MAE: " + OpenTrade.MAE.ToString + ", Max Pos: " + OpenTrade.MaxPos.ToString + ", P/L: " + OpenTrade.PL.ToString)
                        MN.Logger.logger("Open Trade: " + tnewpos.ToString + ", Theo Avg: " + OpenTrade.TheoAvg.ToString)
                        MN.Logger.logger("Open Trade: " + tnewpos.ToString + ", TIT: " + OpenTrade.TIT.Hours.ToString("D2") + ":" + OpenTrade.TIT.Minutes.ToString("D2") + ":" + OpenTrade.TIT.Seconds.ToString("D2") + ", TSB: " + OpenTrade.TSB.Hours.ToString("D2") + ":" + OpenTrade.TSB.Minutes.ToString("D2") + ":" + OpenTrade.TSB.Seconds.ToString("D2"))
                    End If
                    MN.Logger.logger("*** End of trade analsysis")
                End If
                ' Cleared only here, inside the branch that found fills, so a logging request set
                ' by a save waits until a pass that has fills.
                LogAnalysis = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Requests one subscription per symbol and minute. The key joins the symbol, the yyyyMMdd date
    ''' and HHmm, and MN.SecHistReqs remembers keys already sent. Example: fills at 14:05:37 and
    ''' 14:05:59 on the same day share a key and cause one request starting at 14:05:00.
    ''' </summary>
    Public Sub RequestSecondData(ByVal xcomm As Commodity, ByVal TimeStamp As DateTime)

        Dim s_key As String = xcomm.Symbol + "-" + TimeStamp.Year.ToString("D4") + TimeStamp.Month.ToString("D2") + TimeStamp.Day.ToString("D2") + "-" + TimeStamp.Hour.ToString("D2") + TimeStamp.Minute.ToString("D2")
        Dim RequestTime As DateTime
        Dim ReqEndTime As DateTime

        If Not MN.SecHistReqs.Contains(s_key) Then
            RequestTime = New DateTime(TimeStamp.Year, TimeStamp.Month, TimeStamp.Day, TimeStamp.Hour, TimeStamp.Minute, 0)
            ReqEndTime = New DateTime(TimeStamp.AddMinutes(1).Year, TimeStamp.AddMinutes(1).Month, TimeStamp.AddMinutes(1).Day, TimeStamp.AddMinutes(1).Hour, TimeStamp.AddMinutes(1).Minute, 0)
            MN.GFXFace.SubscribeHist(xcomm, 1, RequestTime, False, False, True)
            MN.SecHistReqs.Add(s_key, s_key)
        End If
    End Sub
    ''' <summary>
    ''' Splits fills FirstFillIdx..LastFillIdx into buys and sells, orders each list newest first
    ''' and pairs them off unit by unit from the newest, so matching is last-in first-out. Matched
    ''' pairs give closed points; leftovers are marked at TestPrice unless it is the -999999 marker.
    ''' Both totals are divided by tick size. Example: Buy 2 at 100, Sell 1 at 101, TestPrice 102,
    ''' tick 0.25 give ClosePL 4 and OpenPL 8. An empty range or an unlisted Sym returns zeros.
    ''' </summary>
    Public Function CalcCloseOpenPL(ByVal Fills As NewFillStruct(), ByVal FirstFillIdx As Integer, ByVal LastFillIdx As Integer, ByVal TestPrice As Double) As PLStruct
        Dim Fill As NewFillStruct
        Dim tstruct As NewFillStruct
        Dim Longs As NewFillStruct()
        Dim Shorts As NewFillStruct()
        Dim count As Integer
        Dim i As Integer
        Dim idx2 As Integer
        Dim xtqty As Integer
        Dim longfillprice As Double
        Dim shortfillprice As Double
        Dim xcomm As Commodity
        Dim xpl As PLStruct
        xpl.ClosePL = 0
        xpl.OpenPL = 0
        xpl.CloseCount = 0

        ' The following code figures out the total amount of closed PL that
        ' comes from the most recent trade segment

        ' First, get multiple matrix arrays for longs and shorts
        count = 0
        If Not Fills Is Nothing Then
            For i = FirstFillIdx To LastFillIdx
                Fill = Fills(i)
                If Fill.Side = Values.Orders.OrderSide.Buy Then
                    If Longs Is Nothing Then
                        ReDim Longs(0)
                        count = 0
                    Else
                        count = Longs.Length
                        ReDim Preserve Longs(count)
                    End If
                    Longs(count) = Fill
                Else
                    If Shorts Is Nothing Then
                        ReDim Shorts(0)
                        count = 0
                    Else
                        count = Shorts.Length
                        ReDim Preserve Shorts(count)
                    End If
                    Shorts(count) = Fill
                End If
            Next

            ' Sort longs by time
            If Not Longs Is Nothing Then
                If Longs.Length > 1 Then
                    idx2 = Longs.Length - 2
                    For i = 0 To Longs.Length - 2
                        For count = 0 To idx2
                            ' Swapping when the earlier slot is older pushes newer fills forward,
                            ' leaving the list in descending time order.
                            If Longs(count).FillTime < Longs(count + 1).FillTime Then
                                tstruct = Longs(count)
                                Longs(count) = Longs(count + 1)
                                Longs(count + 1) = tstruct
                            End If
                        Next
                        idx2 = idx2 - 1
                    Next
                End If
            End If

            ' Sort shorts by time
            If Not Shorts Is Nothing Then
                If Shorts.Length > 1 Then
                    idx2 = Shorts.Length - 2
                    For i = 0 To Shorts.Length - 2
                        For count = 0 To idx2
                            If Shorts(count).FillTime < Shorts(count + 1).FillTime Then
                                tstruct = Shorts(count)
                                Shorts(count) = Shorts(count + 1)
                                Shorts(count + 1) = tstruct
                            End If
                        Next
                        idx2 = idx2 - 1
                    Next
                End If
            End If

            If MN.Comms.CommodityList.Contains(Sym) Then
                xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)

                ' Offset longs and shorts averaging out trades to give an average segment entry price
                If Not Longs Is Nothing And Not Shorts Is Nothing Then
                    i = 0
                    count = 0
                    ' Each pass matches the current buy against the current sell and moves past
                    ' whichever is used up, so the loop ends once either list is exhausted.
                    While (i < Longs.Length And count < Shorts.Length)
                        If Longs(i).Qty > 0 And Shorts(count).Qty > 0 Then
                            longfillprice = Longs(i).Price
                            shortfillprice = Shorts(count).Price
                            xtqty = Math.Min(Longs(i).Qty, Shorts(count).Qty)
                            xpl.CloseCount = xpl.CloseCount + xtqty
                            xpl.ClosePL = xpl.ClosePL + xtqty * shortfillprice - xtqty * longfillprice
                            ' These lowered quantities change only the local Longs and Shorts
                            ' copies; the caller's Fills array keeps its quantities for later
                            ' calls.
                            Longs(i).Qty = Longs(i).Qty - xtqty
                            Shorts(count).Qty = Shorts(count).Qty - xtqty
                        End If
                        If Longs(i).Qty <= 0 Then i = i + 1
                        If Shorts(count).Qty <= 0 Then count = count + 1
                    End While
                End If

                ' Each unmatched long earns TestPrice minus its price per unit, and each unmatched
                ' short its price minus TestPrice. Fully matched entries have Qty 0 and add
                ' nothing.
                If TestPrice <> -999999.0# Then
                    ' Offset unmatched longs and shorts, then calculate points of open P&L
                    If Not Longs Is Nothing Then
                        For i = 0 To Longs.Length - 1
                            xpl.OpenPL = xpl.OpenPL + Longs(i).Qty * (TestPrice - Longs(i).Price)
                        Next
                    End If
                    If Not Shorts Is Nothing Then
                        For count = 0 To Shorts.Length - 1
                            xpl.OpenPL = xpl.OpenPL + Shorts(count).Qty * (Shorts(count).Price - TestPrice)
                        Next
                    End If
                End If

                ' Translate points into ticks
                xpl.ClosePL = xpl.ClosePL / xcomm.GFContract.TickSize
                xpl.OpenPL = xpl.OpenPL / xcomm.GFContract.TickSize
            End If
        End If
        Return xpl
    End Function
    ''' <summary>
    ''' Ticks from Price up to the highest bar in the range, floored at zero. A missing price (the
    ''' -999999 marker), an unlisted contract or a range with no bars all give 0.
    ''' </summary>
    Public Function CalcMaxUpside(ByVal Price As Double, ByVal StartTime As DateTime, ByVal EndTime As DateTime) As Integer
        Dim PeriodHighValue As Double = -999999.0#
        Dim xcomm As Commodity
        Dim xhighlow As PeriodOHLCStruct
        Dim Highlow As Object = -999999

        CalcMaxUpside = -999999

        If Price <> -999999.0# Then
            If MN.Comms.CommodityList.Contains(Sym) Then
                xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)

                Highlow = PeriodOHLC(xcomm, StartTime, EndTime)

                xhighlow = CType(Highlow, PeriodOHLCStruct)

                PeriodHighValue = xhighlow.High

                If PeriodHighValue <> -999999.0# Then
                    CalcMaxUpside = CInt((PeriodHighValue - Price) / xcomm.GFContract.TickSize)

                    If CalcMaxUpside < 0 Then
                        CalcMaxUpside = 0
                    End If
                End If
            End If
        End If
        If CalcMaxUpside = -999999 Then
            CalcMaxUpside = 0
        End If
    End Function
    ''' <summary>
    ''' Mirror of CalcMaxUpside: ticks from Price down to the range low, floored at zero. It gives 0
    ''' when there is no price, no listed contract or no bar data.
    ''' </summary>
    Public Function CalcMaxDownSide(ByVal Price As Double, ByVal StartTime As DateTime, ByVal EndTime As DateTime) As Integer
        Dim PeriodLowValue As Double = 999999.0#
        Dim xcomm As Commodity
        Dim xhighlow As PeriodOHLCStruct
        Dim Highlow As Object = 999999.0#

        CalcMaxDownSide = 999999

        If Price <> -999999.0# Then
            If MN.Comms.CommodityList.Contains(Sym) Then
                xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)
                Highlow = PeriodOHLC(xcomm, StartTime, EndTime)

                xhighlow = CType(Highlow, PeriodOHLCStruct)

                PeriodLowValue = xhighlow.Low

                If PeriodLowValue <> 999999 Then
                    CalcMaxDownSide = CInt((Price - PeriodLowValue) / xcomm.GFContract.TickSize)

                    If CalcMaxDownSide < 0 Then
                        CalcMaxDownSide = 0
                    End If
                End If
            End If
        End If
        If CalcMaxDownSide = 999999 Then
            CalcMaxDownSide = 0
        End If
    End Function
    ''' <summary>
    ''' Returns the range high from PeriodOHLC, or -999999 when Sym is not listed or no bar falls in
    ''' the range. Passed to CalcCloseOpenPL, that value makes it skip open P&amp;L.
    ''' </summary>
    Public Function CalcSegHigh(ByVal StartTime As DateTime, ByVal EndTime As DateTime) As Double
        Dim xcomm As Commodity
        Dim PeriodHighValue As Double = -999999.0#
        Dim xhighlow As PeriodOHLCStruct
        Dim Highlow As Object = -999999

        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)

            Highlow = PeriodOHLC(xcomm, StartTime, EndTime)

            xhighlow = CType(Highlow, PeriodOHLCStruct)

            PeriodHighValue = xhighlow.High
        End If
        Return PeriodHighValue
    End Function
    ''' <summary>
    ''' Returns the range low. An empty range's 999999 low is turned into -999999, so both segment
    ''' functions report missing data with the marker CalcCloseOpenPL checks for.
    ''' </summary>
    Public Function CalcSegLow(ByVal StartTime As DateTime, ByVal EndTime As DateTime) As Double
        Dim xcomm As Commodity
        Dim PeriodLowValue As Double = -999999.0#
        Dim xhighlow As PeriodOHLCStruct
        Dim Highlow As Object = -999999
        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)
            Highlow = PeriodOHLC(xcomm, StartTime, EndTime)

            xhighlow = CType(Highlow, PeriodOHLCStruct)

            PeriodLowValue = xhighlow.Low

            If PeriodLowValue = 999999.0# Then
                PeriodLowValue = -999999.0#
            End If
        End If
        Return PeriodLowValue
    End Function
    ''' <summary>
    ''' Same as CalcSegHigh, but from StartTime up to the present through PeriodOHLCToNow.
    ''' </summary>
    Public Function CalcSegHighToNow(ByVal StartTime As DateTime) As Double
        Dim xcomm As Commodity
        Dim PeriodHighValue As Double = -999999.0#
        Dim Highlow As Object = -999999
        Dim xhighlow As PeriodOHLCStruct

        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)

            Highlow = PeriodOHLCToNow(xcomm, StartTime)

            xhighlow = CType(Highlow, PeriodOHLCStruct)

            PeriodHighValue = xhighlow.High
        End If
        Return PeriodHighValue
    End Function
    ''' <summary>
    ''' Same as CalcSegLow, but up to the present, again with the empty-range 999999 low turned into
    ''' -999999.
    ''' </summary>
    Public Function CalcSegLowToNow(ByVal StartTime As DateTime) As Double
        Dim xcomm As Commodity
        Dim PeriodLowValue As Double = -999999.0#
        Dim xhighlow As PeriodOHLCStruct
        Dim Highlow As Object = -999999

        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)

            Highlow = PeriodOHLCToNow(xcomm, StartTime)

            xhighlow = CType(Highlow, PeriodOHLCStruct)

            PeriodLowValue = xhighlow.Low

            If PeriodLowValue = 999999.0# Then
                PeriodLowValue = -999999.0#
            End If
        End If
        Return PeriodLowValue
    End Function
    ''' <summary>
    ''' Chooses bar sources by span. Short spans (under a minute, or under two minutes with minute
    ''' numbers differing by at most one) use second bars only. Longer spans use seconds from
    ''' StartTime to the next whole minute, minute bars up to EndTime's whole minute, then seconds
    ''' to EndTime. Example: 10:03:40 to 10:07:15 reads seconds to 10:04:00, minute bars 10:04 to
    ''' 10:06, and seconds 10:07:00 to 10:07:15. Only High and Low are set for long spans; the
    ''' result is returned as Object and callers convert it with CType.
    ''' </summary>
    Function PeriodOHLC(ByVal XComm As Commodity, ByVal StartTime As DateTime, ByVal EndTime As DateTime) As Object
        Dim FirstPeriodStartTime As DateTime = New DateTime(StartTime.AddMinutes(1).Year, StartTime.AddMinutes(1).Month, StartTime.AddMinutes(1).Day, StartTime.AddMinutes(1).Hour, StartTime.AddMinutes(1).Minute, 0)
        Dim LastPeriodEndTime As DateTime
        Dim PeriodStartTime As DateTime
        Dim PeriodEndTime As DateTime
        Dim FirstPeriodHighLow As PeriodOHLCStruct
        Dim LastPeriodHighLow As PeriodOHLCStruct
        Dim MinPeriodHighLow As PeriodOHLCStruct
        Dim PeriodOHLCStruct As PeriodOHLCStruct
        Dim xts As TimeSpan

        xts = EndTime - StartTime

        If (xts.TotalSeconds < 60) Or (xts.TotalSeconds < 120 And EndTime.Minute - StartTime.Minute <= 1) Then
            PeriodOHLCStruct = PeriodSecondsOHLC(XComm.SecHist, StartTime, EndTime)
        Else
            FirstPeriodStartTime = New DateTime(StartTime.AddMinutes(1).Year, StartTime.AddMinutes(1).Month, StartTime.AddMinutes(1).Day, StartTime.AddMinutes(1).Hour, StartTime.AddMinutes(1).Minute, 0)
            LastPeriodEndTime = New DateTime(EndTime.Year, EndTime.Month, EndTime.Day, EndTime.Hour, EndTime.Minute, 0)
            PeriodStartTime = New DateTime(StartTime.AddMinutes(1).Year, StartTime.AddMinutes(1).Month, StartTime.AddMinutes(1).Day, StartTime.AddMinutes(1).Hour, StartTime.AddMinutes(1).Minute, 0)
            PeriodEndTime = New DateTime(EndTime.Year, EndTime.Month, EndTime.Day, EndTime.Hour, EndTime.Minute, 0)

            FirstPeriodHighLow = PeriodSecondsOHLC(XComm.SecHist, StartTime, FirstPeriodStartTime)

            MinPeriodHighLow = PeriodMinOHLC(XComm.MinHist, PeriodStartTime, PeriodEndTime)

            LastPeriodHighLow = PeriodSecondsOHLC(XComm.SecHist, LastPeriodEndTime, EndTime)

            PeriodOHLCStruct.High = System.Math.Max(FirstPeriodHighLow.High, MinPeriodHighLow.High)
            PeriodOHLCStruct.High = System.Math.Max(PeriodOHLCStruct.High, LastPeriodHighLow.High)

            PeriodOHLCStruct.Low = System.Math.Min(FirstPeriodHighLow.Low, MinPeriodHighLow.Low)
            PeriodOHLCStruct.Low = System.Math.Min(PeriodOHLCStruct.Low, LastPeriodHighLow.Low)
        End If
        Return PeriodOHLCStruct
    End Function
    ''' <summary>
    ''' Same split as PeriodOHLC with Now as the end, except that the minute part takes every minute
    ''' bar from the next whole minute on and no trailing second slice is read. Second bars alone
    ''' are used only while the span is under 120 seconds and still in the same minute number.
    ''' </summary>
    Function PeriodOHLCToNow(ByVal XComm As Commodity, ByVal StartTime As DateTime) As Object
        Dim FirstPeriodStartTime As DateTime = New DateTime(StartTime.AddMinutes(1).Year, StartTime.AddMinutes(1).Month, StartTime.AddMinutes(1).Day, StartTime.AddMinutes(1).Hour, StartTime.AddMinutes(1).Minute, 0)
        Dim PeriodStartTime As DateTime
        Dim FirstPeriodHighLow As PeriodOHLCStruct
        Dim MinPeriodHighLow As PeriodOHLCStruct
        Dim PeriodOHLCStruct As PeriodOHLCStruct
        Dim xts As TimeSpan

        xts = Now - StartTime

        If (xts.TotalSeconds < 120) And (Now.Minute = StartTime.Minute) Then
            PeriodOHLCStruct = PeriodSecondsOHLC(XComm.SecHist, StartTime, Now)
        Else
            FirstPeriodStartTime = New DateTime(StartTime.AddMinutes(1).Year, StartTime.AddMinutes(1).Month, StartTime.AddMinutes(1).Day, StartTime.AddMinutes(1).Hour, StartTime.AddMinutes(1).Minute, 0)
            PeriodStartTime = New DateTime(StartTime.AddMinutes(1).Year, StartTime.AddMinutes(1).Month, StartTime.AddMinutes(1).Day, StartTime.AddMinutes(1).Hour, StartTime.AddMinutes(1).Minute, 0)

            FirstPeriodHighLow = PeriodSecondsOHLC(XComm.SecHist, StartTime, FirstPeriodStartTime)

            MinPeriodHighLow = PeriodMinOHLCToNow(XComm.MinHist, PeriodStartTime)

            PeriodOHLCStruct.High = System.Math.Max(FirstPeriodHighLow.High, MinPeriodHighLow.High)
            PeriodOHLCStruct.Low = System.Math.Min(FirstPeriodHighLow.Low, MinPeriodHighLow.Low)
        End If
        Return PeriodOHLCStruct
    End Function
    ''' <summary>
    ''' Aggregates second bars with StartTime &lt; BarDtTm &lt;= EndTime. A StartTime of MinValue,
    ''' as on the carried-in fill, returns the empty result. To begin the scan near StartTime, it
    ''' probes GetBar by time from one second before StartTime, up to 11 tries, and starts from the
    ''' first valid bar's relative index. With no hit it starts from -(BarCount - 1). Indices rise
    ''' to 0, and the scan stops once a bar is past EndTime.
    ''' </summary>
    Function PeriodSecondsOHLC(ByVal Hist As SecondHistory.SecondHistory, ByVal StartTime As DateTime, ByVal EndTime As DateTime) As PeriodOHLCStruct
        Dim PeriodOHLCStruct As PeriodOHLCStruct
        Dim GetBResult As SecondHistory.SecondHistory.GetBarResult
        Dim s_time As DateTime
        Dim idx1 As Integer
        Dim count As Integer
        Dim idx2 As Integer
        Dim xbar As SecondHistory.SecondHistory.Bar

        PeriodOHLCStruct = New PeriodOHLCStruct
        PeriodOHLCStruct.NumBars = 0
        PeriodOHLCStruct.Open = CDbl(-999999)
        PeriodOHLCStruct.Close = CDbl(-999999)
        PeriodOHLCStruct.High = CDbl(-999999)
        PeriodOHLCStruct.Low = CDbl(999999)
        PeriodOHLCStruct.FirstBarDtTm = DateTime.MinValue
        PeriodOHLCStruct.LastBarDtTm = DateTime.MinValue

        If StartTime = DateTime.MinValue Then
            Return PeriodOHLCStruct
        End If

        s_time = StartTime.AddSeconds(-1)
        idx1 = -(Hist.BarCount - 1)    ' start at the last bar added

        For count = 0 To 10
            GetBResult = Hist.GetBar(s_time)
            If GetBResult.ValidBar = True Then
                idx1 = GetBResult.RelBar
                Exit For
            End If
            s_time = s_time.AddSeconds(1)
        Next

        ' With no bars at all, the result keeps its -999999 and 999999 markers, which the CalcSeg
        ' functions treat as missing data.
        If Hist.BarCount <= 0 Then Return PeriodOHLCStruct

        For idx2 = idx1 To 0
            xbar = Hist.GetBar(idx2).Bar

            If xbar.BarDtTm > StartTime And xbar.BarDtTm <= EndTime Then
                If PeriodOHLCStruct.Open = CDbl(-999999) Then

                    PeriodOHLCStruct.Open = xbar.Open

                    PeriodOHLCStruct.FirstBarDtTm = xbar.BarDtTm
                End If

                If xbar.High > PeriodOHLCStruct.High Then
                    PeriodOHLCStruct.High = xbar.High
                End If

                If xbar.Low < PeriodOHLCStruct.Low Then
                    PeriodOHLCStruct.Low = xbar.Low
                End If
                PeriodOHLCStruct.Close = xbar.Close
                PeriodOHLCStruct.LastBarDtTm = xbar.BarDtTm
                PeriodOHLCStruct.NumBars = PeriodOHLCStruct.NumBars + 1
            End If

            If xbar.BarDtTm > EndTime Then Exit For
        Next
        Return PeriodOHLCStruct
    End Function
    ''' <summary>
    ''' Minute-bar counterpart with a half-open range, StartTime &lt;= BarDtTm &lt; EndTime, so the
    ''' minute starting at EndTime's whole minute is left to the trailing second slice in
    ''' PeriodOHLC. Close starts at 0 here rather than -999999.
    ''' </summary>
    Function PeriodMinOHLC(ByVal Hist As LAHist.LAHist, ByVal StartTime As DateTime, ByVal EndTime As DateTime) As PeriodOHLCStruct
        Dim PeriodOHLCStruct As PeriodOHLCStruct
        Dim idx1 As Integer
        Dim xbar As LAHist.LAHist.Bar

        PeriodOHLCStruct = New PeriodOHLCStruct
        PeriodOHLCStruct.NumBars = 0
        PeriodOHLCStruct.Open = CDbl(-999999)
        PeriodOHLCStruct.Close = 0
        PeriodOHLCStruct.High = CDbl(-999999)
        PeriodOHLCStruct.Low = CDbl(999999)
        PeriodOHLCStruct.FirstBarDtTm = DateTime.MinValue
        PeriodOHLCStruct.LastBarDtTm = DateTime.MinValue

        If Hist.BarCount > 0 Then
            For idx1 = -(Hist.BarCount - 1) To 0
                xbar = Hist.GetBar(idx1).Bar


                If xbar.BarDtTm >= StartTime And xbar.BarDtTm < EndTime Then
                    If PeriodOHLCStruct.Open = CDbl(-999999) Then
                        PeriodOHLCStruct.Open = xbar.Open
                        PeriodOHLCStruct.FirstBarDtTm = xbar.BarDtTm
                    End If
                    If xbar.High > PeriodOHLCStruct.High Then
                        PeriodOHLCStruct.High = xbar.High
                    End If
                    If xbar.Low < PeriodOHLCStruct.Low Then
                        PeriodOHLCStruct.Low = xbar.Low
                    End If
                    PeriodOHLCStruct.Close = xbar.Close
                    PeriodOHLCStruct.LastBarDtTm = xbar.BarDtTm
                    PeriodOHLCStruct.NumBars = PeriodOHLCStruct.NumBars + 1
                End If
                If xbar.BarDtTm >= EndTime Then Exit For
            Next
        End If
        Return PeriodOHLCStruct
    End Function
    ''' <summary>
    ''' Takes every minute bar at or after StartTime with no early exit, so the whole history is
    ''' visited on each call.
    ''' </summary>
    Function PeriodMinOHLCToNow(ByVal Hist As LAHist.LAHist, ByVal StartTime As DateTime) As PeriodOHLCStruct
        Dim PeriodOHLCStruct As PeriodOHLCStruct
        Dim idx1 As Integer
        Dim xbar As LAHist.LAHist.Bar

        PeriodOHLCStruct = New PeriodOHLCStruct
        PeriodOHLCStruct.NumBars = 0
        PeriodOHLCStruct.Open = CDbl(-999999)
        PeriodOHLCStruct.Close = 0
        PeriodOHLCStruct.High = CDbl(-999999)
        PeriodOHLCStruct.Low = CDbl(999999)
        PeriodOHLCStruct.FirstBarDtTm = DateTime.MinValue
        PeriodOHLCStruct.LastBarDtTm = DateTime.MinValue

        If Hist.BarCount > 0 Then
            For idx1 = -(Hist.BarCount - 1) To 0
                xbar = Hist.GetBar(idx1).Bar

                If xbar.BarDtTm >= StartTime Then
                    If PeriodOHLCStruct.Open = CDbl(-999999) Then
                        PeriodOHLCStruct.Open = xbar.Open
                        PeriodOHLCStruct.FirstBarDtTm = xbar.BarDtTm
                    End If
                    If xbar.High > PeriodOHLCStruct.High Then
                        PeriodOHLCStruct.High = xbar.High
                    End If
                    If xbar.Low < PeriodOHLCStruct.Low Then
                        PeriodOHLCStruct.Low = xbar.Low
                    End If
                    PeriodOHLCStruct.Close = xbar.Close
                    PeriodOHLCStruct.LastBarDtTm = xbar.BarDtTm
                    PeriodOHLCStruct.NumBars = PeriodOHLCStruct.NumBars + 1
                End If
            Next
        End If
        Return PeriodOHLCStruct
    End Function
    ''' <summary>
    ''' Writes one row per closed trade in list order, and raises RowsofText when the trades
    ''' outnumber it. Running P&amp;L is the cumulative sum of PL in ticks down the rows. Rows
    ''' opened by the carried-in position get an asterisk and reveal LblAsterisk. Position columns
    ''' are green for long trades (MaxPos &gt; 0) and pink otherwise; Gain/Loss and Running P&amp;L
    ''' are green above zero, red below and FromArgb(0) at zero.
    ''' </summary>
    Public Sub DispGrid()
        Dim count As Integer = 0
        Dim xcomm As Commodity
        Dim xtrade As TradeClass.Trade
        Dim xcolor As Color
        Dim i As Short
        Dim runningpl As Integer = 0

        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)
            If xcomm.Trades.TradeList.Count > SummGrid.RowsofText Then
                SummGrid.RowsofText = xcomm.Trades.TradeList.Count
            End If
            For Each xtrade In xcomm.Trades.TradeList
                SummGrid.Texts(count, C_NUM) = xtrade.TradeNum

                SummGrid.Texts(count, C_TIME) = xtrade.StartTime.Hour.ToString("D2") + ":" + xtrade.StartTime.Minute.ToString("D2") + ":" + xtrade.StartTime.Second.ToString("D2")

                If xtrade.PrevPosTrade = True Then
                    SummGrid.Texts(count, C_NUM) = SummGrid.Texts(count, C_NUM) + "*"
                    LblAsterisk.Visible = True
                End If

                SummGrid.Texts(count, C_GL) = xtrade.PL

                SummGrid.Texts(count, C_MFE) = xtrade.MFE
                SummGrid.Texts(count, C_MAE) = xtrade.MAE
                SummGrid.Texts(count, C_BSO) = xtrade.BSO

                ' A plus sign marks long sizes; short sizes already carry their own minus sign.
                If xtrade.MaxPos > 0 Then
                    SummGrid.Texts(count, C_MAXPOS) = "+" + xtrade.MaxPos.ToString
                Else
                    SummGrid.Texts(count, C_MAXPOS) = xtrade.MaxPos
                End If

                SummGrid.Texts(count, C_TIT) = xtrade.TIT.Hours.ToString("D2") + ":" + xtrade.TIT.Minutes.ToString("D2") + ":" + xtrade.TIT.Seconds.ToString("D2")

                SummGrid.Texts(count, C_TSB) = xtrade.TSB.Hours.ToString("D2") + ":" + xtrade.TSB.Minutes.ToString("D2") + ":" + xtrade.TSB.Seconds.ToString("D2")

                runningpl = runningpl + xtrade.PL

                SummGrid.Texts(count, C_RUNPL) = runningpl

                If xtrade.MaxPos > 0 Then
                    xcolor = Color.PaleGreen
                Else
                    xcolor = Color.Pink
                End If

                For i = C_NUM To C_TSB
                    SummGrid.Colors(count, i) = xcolor
                Next
                SummGrid.Colors(count, C_GL) = Drawing.Color.FromArgb(0)

                If xtrade.PL > 0 Then
                    SummGrid.Colors(count, C_GL) = Drawing.Color.LimeGreen
                End If

                If xtrade.PL < 0 Then
                    SummGrid.Colors(count, C_GL) = Drawing.Color.Red
                End If

                SummGrid.Colors(count, C_RUNPL) = Drawing.Color.FromArgb(0)
                If runningpl > 0 Then
                    SummGrid.Colors(count, C_RUNPL) = Drawing.Color.LimeGreen
                End If
                If runningpl < 0 Then
                    SummGrid.Colors(count, C_RUNPL) = Drawing.Color.Red
                End If
                count = count + 1
            Next

            SummGrid.Display()
        End If
    End Sub
    ''' <summary>
    ''' Draws the commodity's current trade list; VKChart must already have been created in Load.
    ''' </summary>
    Public Sub ShowChart()
        Dim xcomm As Commodity

        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)

            VKChart.DrawChart(xcomm.Trades)
        End If
    End Sub
    ''' <summary>
    ''' Each scroll moves one row, then redraws through DisplayEmptyGrid, which also refills the
    ''' texts through DispGrid.
    ''' </summary>
    Private Sub BtnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnUp.Click
        SummGrid.ScrollUp(1)
        DisplayEmptyGrid()
    End Sub
    Private Sub BtnDn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDn.Click
        SummGrid.ScrollDown(1)
        DisplayEmptyGrid()
    End Sub
    Private Sub GroupBox1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles GroupBox1.MouseWheel
        If e.Delta > 0 Then
            SummGrid.ScrollUp(1)
            DisplayEmptyGrid()
        End If
        If e.Delta < 0 Then
            SummGrid.ScrollDown(1)
            DisplayEmptyGrid()
        End If
    End Sub
    ''' <summary>
    ''' Fits the row count to the space above BtnDn: 58 pixels are taken off its Y and each row is
    ''' 23 pixels tall, rounded down. Example: BtnDn at Y 426 gives (426 - 58) / 23 = 16 rows. The
    ''' grid is rebuilt only when that count changes, then redrawn and refilled.
    ''' </summary>
    Public Sub DisplayEmptyGrid()
        Dim pix As Integer
        pix = BtnDn.Location.Y - 58
        pix = Int(pix / 23)
        If pix <> SummGrid.GridRows Then
            SummGrid.GridRows = pix
            GridRows = pix
            SummGrid.Create(New Point(2, 60))
        End If
        SummGrid.Display()
        DispGrid()
    End Sub
    ''' <summary>
    ''' Keeps a minimum height of 250 pixels in Normal state. SummGrid is Nothing until Load builds
    ''' it, so an early resize skips the redraw.
    ''' </summary>
    Private Sub TradeSumm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.WindowState = FormWindowState.Normal Then
            If Me.Height < 250 Then
                Me.Height = 250
            End If
            If Not SummGrid Is Nothing Then
                DisplayEmptyGrid()
            End If
        End If
    End Sub
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        Dim hdif As Integer
        Dim xcomm As Commodity

        ' On switching to tab 1, the grid is refit and scrolled so the newest trades sit at the
        ' bottom: VertOffset is the trade count minus the visible rows plus one. Example: 20
        ' trades and 16 rows give an offset of 5.
        If TabControl1.SelectedIndex = 1 Then
            DisplayEmptyGrid()
            SummGrid.VertOffset = 0
            If SummGrid.RowsofText > 0 Then
                If MN.Comms.CommodityList.Contains(Sym) Then
                    xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)
                    If xcomm.Trades.TradeList.Count > SummGrid.GridRows Then
                        hdif = xcomm.Trades.TradeList.Count - SummGrid.GridRows + 1
                        SummGrid.VertOffset = hdif
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Exports closed trades as CSV: a date line, a contract line, a header, then the same columns
    ''' as the grid, with running P/L summed as in DispGrid. A successful write also sets
    ''' LogAnalysis, so a later analysis pass logs its working. On failure, the writer is closed if
    ''' it was opened and the error is shown.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim xtrade As TradeClass.Trade
        Dim xcomm As Commodity
        Dim xpl As Integer = 0
        Dim xsw As StreamWriter
        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)
            SFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            SFD1.FileName = xcomm.Symbol + "-" + Now.Year.ToString("D4") + "-" + Now.Month.ToString("D2") + "-" + Now.Day.ToString("D2") + ".csv"
            If SFD1.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    xsw = New StreamWriter(SFD1.FileName)
                    xsw.WriteLine()
                    xsw.WriteLine("Date: " + Now.ToShortDateString)
                    xsw.WriteLine("Contract: " + Me.Sym + " - " + MN.MarketName(xcomm.GFContract))
                    xsw.WriteLine("Trade No.,Time,MFE,MAE,BSO,Max Pos,TIT,TSB,Gain/Loss,Running P/L")
                    For Each xtrade In xcomm.Trades.TradeList
                        xpl = xpl + xtrade.PL
                        xsw.WriteLine(CStr(xtrade.TradeNum) + "," + xtrade.StartTime.Hour.ToString("D2") + ":" + xtrade.StartTime.Minute.ToString("D2") + ":" + xtrade.StartTime.Second.ToString("D2") + "," + CStr(xtrade.MFE) + "," + CStr(xtrade.MAE) + "," + CStr(xtrade.BSO) + "," + CStr(xtrade.MaxPos) + "," + xtrade.TIT.Hours.ToString("D2") + ":" + xtrade.TIT.Minutes.ToString("D2") + ":" + xtrade.TIT.Seconds.ToString("D2") + "," + xtrade.TSB.Hours.ToString("D2") + ":" + xtrade.TSB.Minutes.ToString("D2") + ":" + xtrade.TSB.Seconds.ToString("D2") + "," + CStr(xtrade.PL) + "," + CStr(xpl))
                    Next
                    xsw.Close()
                    MsgBox("Trades written to " + SFD1.FileName, MsgBoxStyle.OkOnly, "CALBELIX Trade Analyzer")

                    LogAnalysis = True

                Catch ex As Exception
                    If xsw IsNot Nothing Then xsw.Close()
                    MsgBox("Trades not written to " + SFD1.FileName + ": " + ex.Message, MsgBoxStyle.OkOnly, "CALBELIX Trade Analyzer")
                End Try
            End If
        End If
    End Sub
    Private Sub CBStayontop_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBStayontop.CheckedChanged
        If CBStayontop.Checked = True Then
            Me.TopMost = True
        ElseIf CBStayontop.Checked = False Then
            Me.TopMost = False
        End If
    End Sub
    ''' <summary>
    ''' Writes a per-order log for the contract to the Documents folder as Trades-Sym-yyyyMMdd.csv,
    ''' replacing any file with that name. Each row carries the order time shifted by the local UTC
    ''' offset, the total filled quantity, and the signed position change: filled quantity times +1
    ''' for Buy or CoverShort, or -1 for Sell or SellShort.
    ''' </summary>
    Private Sub BtnLogTrades_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnLogTrades.Click
        Dim this_order As GF.Api.Orders.IOrder
        Dim xfill As GF.Api.Orders.Fills.IFill
        Dim tstr As String
        Dim xcomm As Commodity
        Dim xsw As StreamWriter
        Dim filltot As Integer
        Dim fillpx As Double
        Dim ordsidemult As Integer
        Dim xdate As DateTime
        Dim xhrs As TimeSpan
        Dim tz As TimeZone = TimeZone.CurrentTimeZone

        If MN.Comms.CommodityList.Contains(Sym) Then
            xcomm = CType(MN.Comms.CommodityList(Sym), Commodity)
            Try
                tstr = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\Trades-" + Sym + "-" + Now.Date.ToString("yyyyMMdd") + ".csv"
                xsw = New StreamWriter(tstr)
                xsw.WriteLine("Previous position:,,,,,," + CStr(xcomm.PrevPos))
                xsw.WriteLine(" ")
                xsw.WriteLine("Time,ID, Side,Quantity,Symbol,Fill,Pos Chg")

                ' get the history from when the contract is added
                For Each this_order In MN.Ords

                    ' Only handle the selected account
                    If this_order.Account.ToString = MN.GFAccount.ToString Then

                        ' Only handle selected contract
                        If this_order.Contract.Symbol = xcomm.Symbol Then
                            If this_order.SubOrders.Count = 0 Then

                                ' Order times get the same local offset shift as the fills in
                                ' NewAnalyzeTrades.
                                xhrs = tz.GetUtcOffset(this_order.Timestamp)

                                xdate = this_order.Timestamp.Add(xhrs)

                                If this_order.Side = Values.Orders.OrderSide.Buy Or this_order.Side = Values.Orders.OrderSide.CoverShort Then ordsidemult = 1
                                If this_order.Side = Values.Orders.OrderSide.Sell Or this_order.Side = Values.Orders.OrderSide.SellShort Then ordsidemult = -1

                                filltot = 0
                                fillpx = 0
                                For Each xfill In this_order.Fills
                                    filltot = filltot + xfill.Quantity
                                    fillpx = fillpx + xfill.Price
                                Next
                                xsw.WriteLine(xdate.ToString + "," + this_order.ID.ToString + "," + this_order.Side.ToString + "," + CStr(this_order.Quantity) + "," + this_order.Contract.Symbol + "," + CStr(filltot) + "," + CStr(filltot * ordsidemult))
                            End If
                        End If
                    End If
                Next
                xsw.Close()
                MsgBox("Trades written to " + tstr, MsgBoxStyle.OkOnly, "Log Trades")
            Catch ex As Exception
                If xsw IsNot Nothing Then xsw.Close()
                MsgBox("Trades not written to " + tstr + ": " + ex.Message, MsgBoxStyle.OkOnly, "Log Trades")
            End Try
        End If
    End Sub

End Class
