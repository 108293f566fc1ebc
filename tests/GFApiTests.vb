''' <summary>
''' GFAPI as the program uses it, against a small data folder of the GF.Api stand-in that each test
''' writes and names in GF_API_DATA. Collection "GFData" keeps these from running beside other
''' classes that set GF_API_DATA. ESH7 ticks at -180, -120, -60 (twice) and +2 seconds from logon;
''' order 7 (limit) and 8 (stop) are placed at logon.
''' </summary>
<Collection("GFData")>
Public Class GFApiTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder named with a GUID. Dispose also removes the "-away" folder
    ''' that the disconnect test moves this one to.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "gfdata-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly G As New GFAPI("api", "demo", "live")
    ''' <summary>
    ''' Event handlers append to this list and tests read it, so every access except the direct
    ''' reads in ConnectRaisesConnectedOrTheFailReason and
    ''' RepeatedConnectsLookupsAndSubscriptionsRaiseEachResultOnce goes through SyncLock.
    ''' </summary>
    Private ReadOnly Seen As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The "demo" user has an empty status and "lock" has Locked, which the connect theory
        ' expects to see reported as "Failed Locked".
        WriteCsv("users.csv", "user,password,status", "demo,pw,", "lock,pw,Locked")
        WriteCsv("accounts.csv", "user,account", "demo,A1")
        ' SPX is not a future and ZB is in Rates, so the Equity futures are ES, MES and NQ, in
        ' file order.
        WriteCsv("contracts.csv", "id,symbol,base_symbol,base_name,group,is_future,tick_size,price_format",
                 "1,ESH7,ES,E-mini S&P,Equity,True,0.25,2", "2,MESH7,MES,Micro E-mini S&P,Equity,True,0.25,2",
                 "3,NQH7,NQ,E-mini Nasdaq,Equity,True,0.25,2", "4,SPX,SPX,S&P Index,Equity,False,0.01,2",
                 "5,ZBH7,ZB,T-Bond,Rates,True,0.03125,-32")
        ' Both orders are at second 0, so a test reads order 7's Timestamp as the logon time T0.
        WriteCsv("orders.csv", "id,account,symbol,side,type,quantity,price,seconds,parent",
                 "7,A1,ESH7,Buy,Limit,2,100.5,0,", "8,A1,ESH7,Sell,Stop,2,98,0,")
        ' The two ticks at -60 are listed with 103 before 102, which makes that bar open at 103
        ' and close at 102.
        WriteCsv("ticks.csv", "symbol,seconds,price,volume", "ESH7,-180,100,1", "ESH7,-120,101,2",
                 "ESH7,-60,103,3", "ESH7,-60,102,4", "ESH7,2,104,5")
        ' There are three asks and two bids. The DOM test expects the remaining levels to come
        ' back marked empty.
        WriteCsv("dom.csv", "symbol,side,price,size", "ESH7,Ask,102.25,5", "ESH7,Ask,102.5,6", "ESH7,Ask,102.75,7",
                 "ESH7,Bid,102,8", "ESH7,Bid,101.75,9")
        ' The NoFolder case of the connect theory overrides this value, and Dispose clears it.
        Environment.SetEnvironmentVariable("GF_API_DATA", Folder)
        ' These handlers turn the events into the exact strings the tests compare. The Reason
        ' argument of Disconnected is dropped.
        AddHandler G.Connected, Sub() Note("Connected")
        AddHandler G.LoginFailed, Sub(Reason) Note("Failed " & Reason)
        AddHandler G.Disconnected, Sub(Msg, Reason) Note("Disconnected " & Msg)
    End Sub

    ''' <summary>
    ''' G is disposed before the folders it reads are deleted. UseZone(Nothing) is the same call the
    ''' bar theory makes for its rows without a zone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        G.Dispose()
        UseZone(Nothing)
        Environment.SetEnvironmentVariable("GF_API_DATA", Nothing)
        For Each Dir As String In {Folder, Folder & "-away"}
            If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Next
    End Sub

    Private Sub WriteCsv(Name As String, ParamArray Lines() As String)
        File.WriteAllLines(Path.Combine(Folder, Name), Lines)
    End Sub

    Private Sub Note(Text As String)
        SyncLock Seen
            Seen.Add(Text)
        End SyncLock
    End Sub

    Private Function Has(Text As String) As Boolean
        SyncLock Seen
            Return Seen.Contains(Text)
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls every 20 ms until Cond holds or Seconds pass, and returns False on timeout. Cond is
    ''' checked once more at the end, so a condition that turns true right at the limit still
    ''' passes. With the default of 5 seconds, that is about 250 polls.
    ''' </summary>
    Private Shared Function WaitFor(Cond As Func(Of Boolean), Optional Seconds As Integer = 5) As Boolean
        Dim Limit As Date = Date.Now.AddSeconds(Seconds)
        Do Until Cond() OrElse Date.Now > Limit
            Thread.Sleep(20)
        Loop
        Return Cond()
    End Function

    ''' <summary>
    ''' Every test that needs contracts, orders or subscriptions calls this first and waits for
    ''' "Connected".
    ''' </summary>
    Private Sub LogOn()
        G.Connect("demo", "pw", GFAPI.EnvType.API)
        Assert.True(WaitFor(Function() Has("Connected")))
    End Sub

    ''' <summary>
    ''' The ID is compared as text because its type is not Integer. First throws if no order has
    ''' that ID.
    ''' </summary>
    Private Function Order(ID As Integer) As IOrder
        Return G.GetGFOrders().First(Function(o) o.ID.ToString = CStr(ID))
    End Function

    ''' <summary>The ESH7 commodity, its contract found through LookUpContracts.</summary>
    Private Function ESH7() As Commodity
        ' The handler stays attached, so any later lookup in the same test also overwrites Found.
        ' The ES lookup returns both ESH7 and MESH7, so the contract is picked by symbol.
        Dim Found As List(Of IContract) = Nothing
        AddHandler G.LookUpResults, Sub(ReqID, Contracts) Found = Contracts
        G.LookUpContracts(G.GetBaseContract("Equity", "ES"))
        Assert.True(WaitFor(Function() Found IsNot Nothing))
        Return New Commodity With {.Symbol = "ESH7", .GFContract = Found.First(Function(c) c.Symbol = "ESH7")}
    End Function

    <Theory>
    <InlineData("demo", "pw", False, "Connected")>
    <InlineData("demo", "wrong", False, "Failed Invalid User or Password")>
    <InlineData("lock", "pw", False, "Failed Locked")>
    <InlineData("demo", "pw", True, "Failed Connection Error")>
    Public Sub ConnectRaisesConnectedOrTheFailReason(User As String, PassWd As String, NoFolder As Boolean, Expected As String)
        ' The "-missing" folder is never created, so connecting fails with "Connection Error".
        If NoFolder Then Environment.SetEnvironmentVariable("GF_API_DATA", Folder & "-missing")
        G.Connect(User, PassWd, GFAPI.EnvType.Demo)
        ' Only the first event raised is checked.
        Assert.True(WaitFor(Function() Seen.Count > 0))
        Assert.Equal(Expected, Seen(0))
    End Sub

    <Fact>
    Public Sub GetBaseContractsGivesTheGroupsFuturesOnly()
        LogOn()
        Assert.Equal({"ES", "MES", "NQ"}, G.GetBaseContracts("Equity").Select(Function(b) b.Symbol))
    End Sub

    <Fact>
    Public Sub GetBaseContractGivesTheGroupsFutureOfThatSymbolOrNothing()
        LogOn()
        Assert.Equal("MES", G.GetBaseContract("Equity", "MES").Symbol)
        ' ZB exists, but in Rates, so the Equity lookup gives Nothing.
        Assert.Null(G.GetBaseContract("Equity", "ZB"))
    End Sub

    <Fact>
    Public Sub LookUpContractsReturnsTheContractsWhoseBaseSymbolContainsIt()
        LogOn()
        Dim Got As List(Of IContract) = Nothing, GotID As GF.Api.Contracts.Lookup.SymbolLookupRequestID
        AddHandler G.LookUpResults, Sub(ReqID, Contracts)
                                        GotID = ReqID
                                        Got = Contracts
                                    End Sub
        ' The returned request ID must match the one raised with the results. "ES" is contained in
        ' the base symbols ES and MES but not NQ, hence ESH7 and MESH7.
        Dim SentID = G.LookUpContracts(G.GetBaseContract("Equity", "ES"))
        Assert.True(WaitFor(Function() Got IsNot Nothing))
        Assert.Equal(SentID, GotID)
        Assert.Equal({"ESH7", "MESH7"}, Got.Select(Function(c) c.Symbol))
    End Sub

    <Theory>
    <InlineData(False, 1, 60, Nothing)>
    <InlineData(True, 10, 10, Nothing)>
    <InlineData(False, 1, 60, "Asia/Kolkata")>
    Public Sub SubscribeHistSendsBarsBuiltFromTheTicksAndKeepsThemUpdated(SecondBars As Boolean, Period As Integer, SpanSecs As Integer, Zone As String)
        UseZone(Zone) ' bars are stamped in local time, a half-hour offset too
        LogOn()
        ' T0 appears to be in UTC, since UnsubscribingAfterSubscribingAgainStopsTheNewSubscription
        ' compares it with Date.UtcNow.
        Dim T0 As Date = Order(7).Timestamp ' placed at logon
        Dim Bars As New Dictionary(Of Date, LAHist.LAHist.Bar) ' a resent bar replaces the one held
        AddHandler G.BarUpdate, Sub(S, B)
                                    SyncLock Bars
                                        Bars(B.BarDtTm) = B
                                    End SyncLock
                                End Sub
        ' Starting an hour back covers the tick at -180 seconds.
        G.SubscribeHist(ESH7(), Period, Date.Now.AddHours(-1), SecondBars:=SecondBars)
        ' The fourth bar comes from the tick 2 seconds after logon, so this waits for live data as
        ' well as history.
        Assert.True(WaitFor(Function() Bars.Count >= 4))
        ' open time (seconds from logon), open, high, low, close, volume: the two -60 ticks share a bar
        Dim Expected = {(-180, 100.0, 100.0, 100.0, 100.0, 1), (-120, 101.0, 101.0, 101.0, 101.0, 2),
                        (-60, 103.0, 103.0, 102.0, 102.0, 7), (2, 104.0, 104.0, 104.0, 104.0, 5)}
        Dim Span As Long = TimeSpan.FromSeconds(SpanSecs).Ticks
        ' The -60 bar has volume 3 + 4 = 7, low 102, and high and open 103.
        Assert.Equal(4, Bars.Count)
        For i As Integer = 0 To 3
            Dim At As Date = T0.AddSeconds(Expected(i).Item1)
            ' The expected open time is floored to the bar span. For example, 10:00:37 becomes
            ' 10:00:30 with 10-second bars and 10:00:00 with minute bars.
            Dim Open As New Date(At.Ticks - At.Ticks Mod Span)
            Dim B = Bars(Bars.Keys.OrderBy(Function(k) k).ElementAt(i))
            ' The floored time then gets the local UTC offset. With a +5:30 zone, a 10:00:00 bar
            ' becomes 15:30:00, so flooring before the shift keeps minute bars aligned.
            Assert.Equal(Open.Add(TimeZone.CurrentTimeZone.GetUtcOffset(Open)), B.BarDtTm)
            Assert.Equal((Expected(i).Item2, Expected(i).Item3, Expected(i).Item4, Expected(i).Item5, CLng(Expected(i).Item6)),
                         (B.Open, B.High, B.Low, B.Close, B.Volume))
        Next
    End Sub

    <Fact>
    Public Sub SubscribeDOMSendsTheLevelsWithEmptyOnesMarked()
        LogOn()
        ' Both arrays are set in the same handler call, so waiting on Bids is enough.
        Dim Asks() As Commodity.PricePointStruct = Nothing, Bids() As Commodity.PricePointStruct = Nothing
        AddHandler G.DOMUpdate, Sub(Sym, A, B)
                                    Asks = A
                                    Bids = B
                                End Sub
        G.SubscribeDOM(ESH7())
        Assert.True(WaitFor(Function() Bids IsNot Nothing))
        Assert.Equal({102.25, 102.5, 102.75, -999999, -999999, -999999, -999999, -999999, -999999, -999999},
                     Asks.Take(10).Select(Function(p) p.Price))
        ' An empty level has a size of 0 as well as the price -999999.
        Assert.Equal({5, 6, 7, 0, 0}, Asks.Take(5).Select(Function(p) p.NumCons))
        Assert.Equal({102.0, 101.75, -999999, -999999}, Bids.Take(4).Select(Function(p) p.Price))
        Assert.Equal({8, 9, 0, 0}, Bids.Take(4).Select(Function(p) p.NumCons))
    End Sub

    <Fact>
    Public Sub SubscribePricesSendsTheDaysFiguresAndBestBidAndAsk()
        LogOn()
        Dim T0 As Date = Order(7).Timestamp
        Dim Got As Object() = Nothing
        AddHandler G.PriceUpdate, Sub(Sym, O, H, L, Last, Bid, Ask, Vol, Chg, LastDtTm)
                                      ' Only the first update is kept, and it comes before the +2
                                      ' tick, so Last is 102.
                                      If Got Is Nothing Then Got = {Sym, O, H, L, Last, Bid, Ask, Vol, Chg, LastDtTm}
                                  End Sub
        G.SubscribePrices(ESH7())
        Assert.True(WaitFor(Function() Got IsNot Nothing))
        ' Open 100 comes from the -180 tick. Volume is 1 + 2 + 3 + 4 = 10, the change of 2.0
        ' equals last minus open here, and bid and ask are the best DOM levels.
        Assert.Equal(New Object() {"ESH7", 100.0, 103.0, 100.0, 102.0, 102.0, 102.25, 10, 2.0, T0.AddSeconds(-60)}, Got)
    End Sub

    <Fact>
    Public Sub RepeatedConnectsLookupsAndSubscriptionsRaiseEachResultOnce()
        G.Connect("demo", "wrong", GFAPI.EnvType.API)
        Assert.True(WaitFor(Function() Has("Failed Invalid User or Password")))
        LogOn()
        Dim Found As List(Of IContract) = Nothing, Lookups, Prices, Doms, FirstBars As Integer
        AddHandler G.LookUpResults, Sub(ReqID, Contracts)
                                        Found = Contracts
                                        Interlocked.Increment(Lookups)
                                    End Sub
        ' Only MESH7 is counted. It has no ticks, yet exactly one price update for it is expected.
        AddHandler G.PriceUpdate, Sub(Sym, O, H, L, Last, Bid, Ask, Vol, Chg, LastDtTm) If Sym = "MESH7" Then Interlocked.Increment(Prices)
        AddHandler G.DOMUpdate, Sub(Sym, A, B) Interlocked.Increment(Doms)
        AddHandler G.BarUpdate, Sub(S, B) If B.Open = 100 Then Interlocked.Increment(FirstBars) ' the -180 tick's bar
        G.LookUpContracts(G.GetBaseContract("Equity", "ES"))
        G.LookUpContracts(G.GetBaseContract("Equity", "ES"))
        Assert.True(WaitFor(Function() Lookups >= 2))
        ' Found holds the results of the later of the two lookups.
        For Each C As IContract In Found ' ESH7 and MESH7, which has no ticks
            Dim Comm As New Commodity With {.Symbol = C.Symbol, .GFContract = C}
            G.SubscribePrices(Comm)
            G.SubscribeDOM(Comm)
            G.SubscribeHist(Comm, 1, Date.Now.AddHours(-1))
        Next
        Assert.True(WaitFor(Function() Doms >= 2 AndAlso Prices >= 1 AndAlso FirstBars >= 1))
        ' The extra wait gives any duplicate events time to arrive before counting.
        Thread.Sleep(300)
        ' Exactly two entries: one failure and a single "Connected", with no disconnect.
        Assert.Equal({"Failed Invalid User or Password", "Connected"}, Seen)
        Assert.Equal({2, 1, 2, 1}, {Lookups, Prices, Doms, FirstBars})
    End Sub

    <Fact>
    Public Sub UnsubscribingAfterSubscribingAgainStopsTheNewSubscription()
        LogOn()
        Dim T0 As Date = Order(7).Timestamp, Comm As Commodity = ESH7(), Prices As Integer = 0
        AddHandler G.PriceUpdate, Sub(Sym, O, H, L, Last, Bid, Ask, Vol, Chg, LastDtTm) Interlocked.Increment(Prices)
        SyncLock G.APILock ' no Advance in between, so neither subscription sends before it stops
            G.SubscribePrices(Comm)
            G.UnSubscribePrices(Comm)
            G.SubscribePrices(Comm)
            G.UnSubscribePrices(Comm)
        End SyncLock
        ' The tick 2 seconds after logon reaches no subscription.
        WaitFor(Function() Date.UtcNow > T0.AddSeconds(3))
        ' The extra wait covers delivery after the +2 tick is due.
        Thread.Sleep(100)
        Assert.Equal(0, Prices)
    End Sub

    <Theory>
    <InlineData(7, 101.25)>
    <InlineData(8, 99.5)>
    Public Sub ReviseOrderGivesALimitOrderTheLimitPriceAndAStopOrderTheStopPrice(ID As Integer, Price As Double)
        LogOn()
        Dim Updated As IOrder = Nothing
        AddHandler G.OrderUpdate, Sub(O) Updated = O
        ' Both prices are passed: order 7 (limit) must take 101.25 and order 8 (stop) 99.5, each
        ' with quantity 3.
        G.ReviseOrder(Order(ID).ID, "t", 3, 101.25, 99.5)
        Assert.True(WaitFor(Function() Updated IsNot Nothing))
        Assert.Equal((ID, 3, Price), (CInt(Updated.ID.ToString), Updated.Quantity, Updated.Price))
    End Sub

    <Fact>
    Public Sub CanOrderCancelsTheOrderSoItNoLongerChanges()
        LogOn()
        Dim Updates As Integer = 0
        AddHandler G.OrderUpdate, Sub(O) Interlocked.Increment(Updates)
        G.CanOrder(Order(7).ID, "t")
        ' The cancel itself raises one update.
        Assert.True(WaitFor(Function() Updates = 1))
        G.ReviseOrder(Order(7).ID, "t", 5, 100.5, 0)
        ' This waits long enough for an update that must not come. The quantity stays at the 2
        ' from orders.csv.
        Thread.Sleep(300)
        Assert.Equal((1, 2), (Updates, Order(7).Quantity))
    End Sub

    <Fact>
    Public Sub ARemovedDataFolderDisconnectsAndGFAPIReconnectsOnceItIsBack()
        ' A wrong password first, as SignIn allows, then the right one.
        G.Connect("demo", "wrong", GFAPI.EnvType.API)
        Assert.True(WaitFor(Function() Has("Failed Invalid User or Password")))
        LogOn()
        ' Moving the folder away makes the next read fail, which raises Disconnected with
        ' "Connection lost".
        Directory.Move(Folder, Folder & "-away")
        Assert.True(WaitFor(Function() Has("Disconnected Connection lost")))
        Directory.Move(Folder & "-away", Folder)
        ' Seen already holds "Connected" from LogOn, so it is cleared before waiting for the
        ' reconnect. The 90-second wait covers several 20-second retries.
        SyncLock Seen
            Seen.Clear()
        End SyncLock
        ' GFAPI retries every 2000 timer ticks of 10 ms
        Assert.True(WaitFor(Function() Has("Connected"), 90))
    End Sub
End Class
