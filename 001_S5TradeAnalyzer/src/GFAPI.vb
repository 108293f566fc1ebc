' Wraps a GF.Api trading client and re-raises its login, disconnect, order, price, depth-of-market
' and bar callbacks as this class's own events, converted into the program's Commodity and LAHist
' types. A 10 ms timer calls the client's Threading.Advance while holding APILock, and on the same
' tick checks whether a reconnect is due. Connect builds the connection context for the chosen
' environment, attaches the login, disconnect and order handlers, then starts an asynchronous
' logon. A login failure with ConnectionError, or a disconnect with reason Unknown, sets
' NeedReconnect, and the timer then retries with the stored context. EndReconnect cancels the
' token so later failures stop scheduling retries. Each Subscribe method attaches its handler
' once, then appends the returned handle to an array that the matching UnSubscribe searches by
' contract ID.
Imports GF.Api
Imports GF.Api.Connection
Imports GF.Api.Contracts.Base
Imports GF.Api.Contracts.Groups
Imports GF.Api.Contracts.Lookup
Imports GF.Api.Contracts.Lookup.Request
Imports GF.Api.Subscriptions.Bars
Imports GF.Api.Accounts
Imports GF.Api.Orders
Imports GF.Api.Values.Users
Imports GF.Api.Utils
Imports GF.Api.Impl
Imports GF.Api.Contracts
Imports GF.Api.Orders.Drafts
Imports GF.Api.Subscriptions.Doms
Imports GF.Api.Subscriptions.Ticks
Imports System.Threading
Imports GF.Api.Values.Contracts.Lookup
Imports GF.Api.Values.Orders
Imports GF.Api.Values.Subscriptions
Imports System.Timers

Public Class GFAPI
    ''' <summary>
    ''' GetVersion joins these two constants with a dot, giving "1.8.0001".
    ''' </summary>
    Public Const Version = "1.8"
    Public Const Revision = "0001"

    Private GFClient As IGFClient
    ''' <summary>
    ''' These three have no As clause, so they are typed Object. Connect passes them through CStr,
    ''' and each environment gets its own UUID.
    ''' </summary>
    Private API_UUID, Demo_UUID, Live_UUID
    ''' <summary>
    ''' Each of these arrays is Nothing until the first subscribe and grows by one element per
    ''' subscribe. Both ReDim Preserve and the Where filter in the UnSubscribe methods build a new
    ''' array, so a reference taken earlier from a property below does not show later changes.
    ''' </summary>
    Private DOMSubscriptions() As IDomSubscription
    Private PriceSubscriptions() As ITickSubscription
    Private BarSubscriptions() As IBarSubscription
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on APITimer_Elapsed binds to it.
    ''' </summary>
    Private WithEvents APITimer As Timers.Timer


    Public ReadOnly Property DOMSubscripts() As IDomSubscription()
        Get
            Return DOMSubscriptions
        End Get
    End Property
    Public ReadOnly Property PriceSubscripts() As ITickSubscription()
        Get
            Return PriceSubscriptions
        End Get
    End Property
    Public ReadOnly Property BarSubscripts() As IBarSubscription()
        Get
            Return BarSubscriptions
        End Get
    End Property

    ''' <summary>
    ''' Kept from the last Connect, so the timer's reconnect and SimpleConnect reuse the same host,
    ''' user and UUID. It is Nothing until Connect has run.
    ''' </summary>
    Private ConnContext As ConnectionContext

    Public Event Connected() ' raised when the connection is successful
    ''' <summary>
    ''' Only the IsCancellationRequested flag of this source is read. It is never passed as a token
    ''' to any call. Its cancelled state is the switch that turns automatic retries off.
    ''' </summary>
    Private CanTokenSource As New CancellationTokenSource
    Public Event LoginFailed(Reason As String) ' raised when there is a failed login
    Public Event Disconnected(Msg As String, Reason As String) ' Raised when we get disconnected
    Public Event LogMsg(Message As String)
    Public Event LookUpResults(ReqID As SymbolLookupRequestID, Contracts As List(Of IContract))
    Public Event DOMUpdate(Symbol As String, Asks() As Commodity.PricePointStruct,
                           Bids() As Commodity.PricePointStruct)
    Public Event PriceUpdate(Symbol As String, Open As Double, High As Double, Low As Double, Last As Double,
                             BestBid As Double, BestAsk As Double, Volume As Integer, NetChange As Double,
                             LastDtTm As Date)
    Public Event BarUpdate(Subscription As IBarSubscription, Bar As LAHist.LAHist.Bar)
    Public Event OrderConfirm(GFOrd As IOrder)
    Public Event OrderUpdate(GFOrd As IOrder)
    Public Event OrderFilled(GFOrd As IOrder)

    ''' <summary>
    ''' Public, so code outside the class can take the same lock that the timer holds around Advance
    ''' and the reconnect check.
    ''' </summary>
    Public APILock As Object

    ''' <summary>
    ''' Set by a connection-error login failure or an Unknown disconnect, and cleared only by a
    ''' successful login.
    ''' </summary>
    Private NeedReconnect As Boolean = False
    ''' <summary>
    ''' Counted in timer ticks. At the 10 ms interval, 2000 ticks is roughly 20 seconds between
    ''' reconnect attempts. It can be longer, because ticks only arrive after their work is done.
    ''' The count is not reset when NeedReconnect turns on, so the first retry waits only for
    ''' whatever count was left.
    ''' </summary>
    Private CountDown As Integer = 2000

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, and a new tick can start before
    ''' the last one ends. The SyncLock keeps Advance and the reconnect check from running at the
    ''' same time.
    ''' </summary>
    Private Sub APITimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles APITimer.Elapsed
        SyncLock APILock
            GFClient.Threading.Advance()
            If NeedReconnect Then
                If CountDown <= 0 Then
                    ' Connect is only called on a closed connection, so an attempt that is still
                    ' opening is not started twice. The countdown restarts in both cases.
                    If GFClient.Connection.Aggregate.IsClosed Then
                        GFClient.Connection.Aggregate.Connect(ConnContext)
                    End If
                    CountDown = 2000
                Else
                    CountDown -= 1
                End If
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The order matters. APILock and GFClient must exist before Start, because the first Elapsed
    ''' uses both.
    ''' </summary>
    Sub New(InAPIUUID As String, InDemoUUID As String, InLiveUUID As String)
        API_UUID = InAPIUUID
        Demo_UUID = InDemoUUID
        Live_UUID = InLiveUUID

        APILock = New Object
        APITimer = New Timers.Timer
        APITimer.Interval = 10
        GFClient = Global.GF.Api.GFApi.CreateClient()
        APITimer.Start()
    End Sub

    ''' <summary>
    ''' A plain method, not an IDisposable implementation, so a Using block will not call it. Until
    ''' Stop, a tick may still run Advance.
    ''' </summary>
    Sub Dispose()
        GFClient.Connection.Aggregate.Disconnect()
        APITimer.Stop()
    End Sub

    Public Function GetVersion() As String
        Return Version & "." & Revision
    End Function

    Public Enum EnvType
        API
        Demo
        Live
    End Enum

    ''' <summary>
    ''' Returns before the logon finishes. The outcome arrives later through LoginComplete, which
    ''' raises Connected, or through GFLoginFailed, which raises LoginFailed.
    ''' </summary>
    Public Sub Connect(User As String, PassWd As String, Environ As EnvType)
        ' A new logon starts with a fresh token, so a failed earlier logon does not stop its retries.
        CanTokenSource = New CancellationTokenSource
        ' Each environment maps to its own server on port 9210 with its matching UUID. A value
        ' outside the enum leaves the previous ConnContext in place.
        Select Case Environ
            Case EnvType.API
                ConnContext = New ConnectionContext("api.gainfutures.com", 9210, User, PassWd, CStr(API_UUID), True)
            Case EnvType.Demo
                ConnContext = New ConnectionContext("sim.gainfutures.com", 9210, User, PassWd, CStr(Demo_UUID), True)
            Case EnvType.Live
                ConnContext = New ConnectionContext("prod.gainfutures.com", 9210, User, PassWd, CStr(Live_UUID), True)
        End Select
        ' The login, disconnect and order handlers must be attached before Connect, so the first
        ' results are not missed. Each is removed first, so a Connect after a failed logon does
        ' not attach it twice.
        RemoveHandler GFClient.Connection.Aggregate.LoginCompleted, AddressOf LoginComplete
        AddHandler GFClient.Connection.Aggregate.LoginCompleted, AddressOf LoginComplete
        RemoveHandler GFClient.Connection.Aggregate.LoginFailed, AddressOf GFLoginFailed
        AddHandler GFClient.Connection.Aggregate.LoginFailed, AddressOf GFLoginFailed
        RemoveHandler GFClient.Connection.Aggregate.Disconnected, AddressOf GFDisconnected
        AddHandler GFClient.Connection.Aggregate.Disconnected, AddressOf GFDisconnected

        RemoveHandler GFClient.Orders.OrderConfirmed, AddressOf GFClient_OnOrderConfirmed
        AddHandler GFClient.Orders.OrderConfirmed, AddressOf GFClient_OnOrderConfirmed
        RemoveHandler GFClient.Orders.OrderStateChanged, AddressOf GFClient_OnOrderChanged
        AddHandler GFClient.Orders.OrderStateChanged, AddressOf GFClient_OnOrderChanged
        RemoveHandler GFClient.Orders.OrderFilled, AddressOf GFClient_OnOrderFilled
        AddHandler GFClient.Orders.OrderFilled, AddressOf GFClient_OnOrderFilled

        GFClient.Connection.Aggregate.Connect(ConnContext)
    End Sub

    ''' <summary>
    ''' Clearing NeedReconnect here is what stops the timer's retry loop after a reconnect succeeds.
    ''' </summary>
    Private Sub LoginComplete(XClient As IGFClient, e As LoginCompleteEventArgs)
        RaiseEvent Connected()
        NeedReconnect = False
    End Sub

    ''' <summary>
    ''' Turns the failure code into readable text. Any reason not listed here is passed on as an
    ''' empty string.
    ''' </summary>
    Private Sub GFLoginFailed(XClient As IGFClient, e As LoginFailedEventArgs)
        Dim sFailReason As String = ""
        Select Case e.FailReason
            Case FailReason.ConnectionError
                sFailReason = "Connection Error"
            Case FailReason.Disabled
                sFailReason = "Disabled"
            Case FailReason.DisconnectedByAdmin
                sFailReason = "Disconnected by Admin"
            Case FailReason.DisconnectedByOwner
                sFailReason = "Disconnected by Owner"
            Case FailReason.Expired
                sFailReason = "Expired"
            Case FailReason.InvalidClientVersion
                sFailReason = "Invalid Client Version"
            Case FailReason.InvalidUserOrPassword
                sFailReason = "Invalid User or Password"
            Case FailReason.LaggedLogon
                sFailReason = "Lagged Logon"
            Case FailReason.Locked
                sFailReason = "Locked"
            Case FailReason.PasswordExpired
                sFailReason = "Password Expired"
            Case FailReason.SessionOpenError
                sFailReason = "Session Open Error"
            Case FailReason.SoftwareNotPermitted
                sFailReason = "Software Not Permitted"
            Case FailReason.UserAlreadyConnected
                sFailReason = "User Already Connected"
        End Select

        RaiseEvent LoginFailed(sFailReason)
        ' Or does not short-circuit, so both sides are always evaluated. Any reason other than
        ' ConnectionError ends retrying. For example, InvalidUserOrPassword goes to EndReconnect.
        ' ConnectionError schedules a retry unless the token was already cancelled.
        If e.FailReason <> FailReason.ConnectionError Or CanTokenSource.IsCancellationRequested Then
            EndReconnect()
        Else
            NeedReconnect = True
        End If
    End Sub

    Private Sub GFDisconnected(XClient As IGFClient, e As DisconnectedEventArgs)
        ' CStr on an enum value gives its numeric value as text, not the member name, so Reason
        ' arrives as a number.
        RaiseEvent Disconnected(e.Message, CStr(e.Reason))
        ' Only an Unknown disconnect reason starts auto-reconnect. Once EndReconnect has cancelled
        ' the token, later disconnects do not retry until the next Connect.
        If e.Reason = DisconnectionReason.Unknown And
            CanTokenSource.IsCancellationRequested = False Then
            ' A fresh, uncancelled source replaces the current one before the retry is flagged.
            CanTokenSource = New CancellationTokenSource
            NeedReconnect = True
        End If
    End Sub

    ''' <summary>
    ''' Cancels the token so later login failures and disconnects do not schedule retries until
    ''' the next Connect.
    ''' </summary>
    Private Sub EndReconnect()
        CanTokenSource.Cancel()
        ' Disconnect is only called while a connection attempt is still in progress, which aborts
        ' the pending logon.
        If GFClient.Connection.Aggregate.IsConnecting Then
            GFClient.Connection.Aggregate.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' These three calls return whatever lists the client currently holds, without filtering.
    ''' </summary>
    Public Function GetAccounts() As List(Of IAccount)
        Return GFClient.Accounts.Get()
    End Function

    Public Function GetGFOrders() As List(Of IOrder)
        Return GFClient.Orders.Get()
    End Function

    Public Function GetGroups() As List(Of ContractGroup)
        Return GFClient.Contracts.Groups.Get()
    End Function

    ''' <summary>
    ''' Keeps only futures whose group name equals GroupName. It returns an empty list, never
    ''' Nothing, when nothing matches.
    ''' </summary>
    Public Function GetBaseContracts(GroupName As String) As List(Of IBaseContract)
        Dim Retrn As New List(Of IBaseContract), BaseCons As List(Of IBaseContract)
        BaseCons = GFClient.Contracts.Base.Get()
        For Each BaseCon As IBaseContract In BaseCons
            If Not BaseCon.IsFuture Then Continue For
            If BaseCon.ContractGroup.Name = GroupName Then
                Retrn.Add(BaseCon)
            End If
        Next
        Return Retrn
    End Function

    ''' <summary>
    ''' Returns the first future whose group and symbol both match, or Nothing if none does.
    ''' </summary>
    Public Function GetBaseContract(GroupName As String, Symbol As String) As IBaseContract
        Dim BaseCons As New List(Of IBaseContract), BaseCon As IBaseContract = Nothing
        BaseCons = GFClient.Contracts.Base.Get()
        For Each BaseCon In BaseCons
            If Not BaseCon.IsFuture Then Continue For
            If BaseCon.ContractGroup.Name = GroupName Then
                If BaseCon.Symbol = Symbol Then
                    Return BaseCon
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The request is asynchronous. The returned ID comes back with the results in LookUpResults,
    ''' so a caller with several lookups open can tell them apart.
    ''' </summary>
    Public Function LookUpContracts(XBaseCon As IBaseContract) As SymbolLookupRequestID
        ' Removed first, so repeated lookups keep one handler.
        RemoveHandler GFClient.Contracts.Lookup.SymbolLookupReceived, AddressOf SymbolLookUpReceived
        AddHandler GFClient.Contracts.Lookup.SymbolLookupReceived, AddressOf SymbolLookUpReceived

        Dim Builder As New SymbolLookupRequestBuilder
        ' Matches any symbol containing the base symbol's text, and WithResultCount caps the reply
        ' at 50 contracts.
        Builder.WithBaseSymbol(XBaseCon.Symbol, TextSearchMode.Contains)
        Builder.WithResultCount(50)

        Return GFClient.Contracts.Lookup.ByCriteria(Builder.Build)
    End Function

    Private Sub SymbolLookUpReceived(XClient As IGFClient, e As SymbolLookupEventArgs)
        RaiseEvent LookUpResults(e.RequestID, e.Contracts)
    End Sub

    Public Sub SubscribePrices(XComm As Commodity)
        ' Subscribes to price updates, which also carry the best bid and ask. The handler is
        ' removed first, so it is attached once however many contracts are subscribed.
        RemoveHandler GFClient.Subscriptions.Price.PriceTick, AddressOf GFClient_OnPriceTick
        AddHandler GFClient.Subscriptions.Price.PriceTick, AddressOf GFClient_OnPriceTick

        Dim PriceSub As ITickSubscription
        ' Subscribing is per contract ID. Calling this twice for one contract stores two handles,
        ' and UnSubscribePrices then needs two calls.
        PriceSub = GFClient.Subscriptions.Price.Subscribe(XComm.GFContract.ID)

        Dim len As Integer
        If PriceSubscriptions Is Nothing Then
            len = 0
        Else
            len = PriceSubscriptions.Length
        End If
        ' ReDim Preserve with upper bound len yields len + 1 elements. For example, Nothing gives
        ' len 0 and a one-element array, and a two-element array gives len 2 and grows to three.
        ReDim Preserve PriceSubscriptions(len)
        PriceSubscriptions(len) = PriceSub
    End Sub

    Public Sub UnSubscribePrices(XComm As Commodity)
        Dim i As Integer, SubFound As Boolean = False
        If PriceSubscriptions IsNot Nothing Then
            ' Exit For leaves i on the matching index. If nothing matches, i ends past the last
            ' index, but SubFound stays False, so i is not used.
            For i = 0 To PriceSubscriptions.Length - 1
                If PriceSubscriptions(i).Contract.ID = XComm.GFContract.ID Then
                    SubFound = True
                    Exit For
                End If
            Next
        End If
        If SubFound Then
            ' Only the first match is unsubscribed. Its entry leaves the array, so a later
            ' subscription to the same contract is the one the next call finds.
            PriceSubscriptions(i).Unsubscribe()
            ' Keeps every element whose index is not i. Removing the last entry leaves an empty
            ' array rather than Nothing, and the next subscribe then appends at index 0.
            PriceSubscriptions = PriceSubscriptions.Where(Function(S, n) n <> i).ToArray
        End If
    End Sub

    Private Sub GFClient_OnPriceTick(XClient As IGFClient, e As PriceChangedEventArgs)
        ' Now send PriceUpdate event
        RaiseEvent PriceUpdate(e.Contract.Symbol, e.Price.OpenPrice, e.Price.HighPrice,
                               e.Price.LowPrice, e.Price.LastPrice, e.Price.BidPrice, e.Price.AskPrice,
                               e.Price.TotalVol, e.Price.Change, e.Price.LastDateTime)
    End Sub

    Public Sub SubscribeDOM(XComm As Commodity)
        RemoveHandler GFClient.Subscriptions.Dom.DomChanged, AddressOf GFClient_OnDomChanged
        AddHandler GFClient.Subscriptions.Dom.DomChanged, AddressOf GFClient_OnDomChanged
        Dim DomSub As IDomSubscription
        ' Same pattern as SubscribePrices: the handler is attached once, and each call appends
        ' another handle, even for a contract that is already subscribed.
        DomSub = GFClient.Subscriptions.Dom.Subscribe(XComm.GFContract.ID)

        Dim len As Integer
        If DOMSubscriptions Is Nothing Then
            len = 0
        Else
            len = DOMSubscriptions.Length
        End If
        ReDim Preserve DOMSubscriptions(len)
        DOMSubscriptions(len) = DomSub

    End Sub

    Public Sub UnSubscribeDOM(XComm As Commodity)
        Dim i As Integer, SubFound As Boolean = False
        If DOMSubscriptions IsNot Nothing Then
            For i = 0 To DOMSubscriptions.Length - 1
                If DOMSubscriptions(i).Contract.ID = XComm.GFContract.ID Then
                    SubFound = True
                    Exit For
                End If
            Next
        End If
        If SubFound Then
            ' Only the first match is unsubscribed. Its entry leaves the array, so a later
            ' subscription to the same contract is the one the next call finds.
            DOMSubscriptions(i).Unsubscribe()
            ' Builds a new array without index i, in the same way as UnSubscribePrices.
            DOMSubscriptions = DOMSubscriptions.Where(Function(S, n) n <> i).ToArray
        End If
    End Sub

    ''' <summary>
    ''' Converts the library's depth into two arrays of levels. Dim x(10) gives indexes 0 to 10, but
    ''' only 0 to 9 are filled, so index 10 always keeps its default zero price and zero size. A
    ''' price of -999999 with size 0 marks an empty level.
    ''' </summary>
    Private Sub GFClient_OnDomChanged(XClient As IGFClient, e As DomChangedEventArgs)
        ' First save off bids and asks
        Dim i, j As Integer
        Dim TempPoints(10) As Commodity.PricePointStruct
        Dim xAsks(10) As Commodity.PricePointStruct

        For i = 0 To 9
            xAsks(i).NumCons = 0
            xAsks(i).Price = -999999
        Next
        Dim xBids(10) As Commodity.PricePointStruct

        For i = 0 To 9
            xBids(i).NumCons = 0
            xBids(i).Price = -999999
        Next

        For i = 0 To 9
            TempPoints(i).Price = Double.MaxValue
            TempPoints(i).NumCons = 0
        Next

        ' Up to 10 ask levels are copied. AskSizes is read at the same indexes as AskLevels, so
        ' each size must line up with its price level. Slots past the last level keep
        ' Double.MaxValue until the next loop.
        If e.Contract.DOM.AskLevels.Count > 0 Then
            For i = 0 To Math.Min(e.Contract.DOM.AskLevels.Count, 10) - 1
                TempPoints(i).Price = e.Contract.DOM.AskLevels(i)
                TempPoints(i).NumCons = e.Contract.DOM.AskSizes(i)
            Next
        End If
        ' Turns the MaxValue placeholders into the -999999 empty marker. For example, 3 ask levels
        ' leave slots 0 to 2 filled and 3 to 9 empty.
        For i = 0 To 9
            If TempPoints(i).Price = Double.MaxValue Then
                TempPoints(i).Price = -999999
            End If
        Next
        For i = 0 To 9
            xAsks(i) = TempPoints(i)
        Next
        For i = 0 To 9
            TempPoints(i).Price = -999999
            TempPoints(i).NumCons = 0
        Next
        ' Bids use -999999 as their placeholder from the start, so the compaction below can drop
        ' unfilled slots. A real bid level priced at exactly -999999 would be dropped along with
        ' them.
        If e.Contract.DOM.BidLevels.Count > 0 Then
            For i = 0 To Math.Min(e.Contract.DOM.BidLevels.Count, 10) - 1
                TempPoints(i).Price = e.Contract.DOM.BidLevels(i)
                TempPoints(i).NumCons = e.Contract.DOM.BidSizes(i)
            Next
        End If
        ' Copies bid levels in order and skips slots marked -999999. j counts the copied levels.
        j = 0
        For i = 0 To 9
            If TempPoints(i).Price <> -999999 Then
                xBids(j) = TempPoints(i)
                j += 1
            End If
            If j > 9 Then
                Exit For
            End If
        Next
        ' Resets every slot after the last copied level. For example, 5 bid levels give j = 5, and
        ' slots 5 to 9 become empty. When j = 9, slot 9 already holds the empty marker from the
        ' first loop.
        If j < 9 Then
            For i = j To 9
                xBids(i).NumCons = 0
                xBids(i).Price = -999999
            Next
        End If
        RaiseEvent DOMUpdate(e.Contract.Symbol, xAsks, xBids)
    End Sub

    ''' <summary>
    ''' The three order handlers are attached in Connect and forward the order object unchanged.
    ''' </summary>
    Private Sub GFClient_OnOrderConfirmed(IGFClient As IGFClient, e As OrderConfirmedEventArgs)
        RaiseEvent OrderConfirm(e.Order)
    End Sub

    Private Sub GFClient_OnOrderChanged(IGFClient As IGFClient, e As OrderStateChangedEventArgs)
        RaiseEvent OrderUpdate(e.Order)

    End Sub

    Private Sub GFClient_OnOrderFilled(IGFClient As IGFClient, e As OrderFilledEventArgs)
        RaiseEvent OrderFilled(e.Order)
    End Sub

    ''' <summary>
    ''' Only sends the cancel request. The log message is raised right away and does not mean the
    ''' cancel was accepted.
    ''' </summary>
    Public Sub CanOrder(OrderID As OrderID, Tag As String)
        GFClient.Orders.CancelOrder(OrderID, SubmissionType.Normal, Nothing, Nothing)
        RaiseEvent LogMsg("Cancelling order " & Tag)
    End Sub

    Public Sub ReviseOrder(OrderID As OrderID, Tag As String, NewQty As Integer, NewLimPrice As Double, NewStopPrice As Double)
        Dim GFOrder As IOrder
        Dim GFOrderDraft As ModifyOrderDraft
        Dim GFOrderDraftBuilder As ModifyOrderDraftBuilder
        Dim PriceChanged As Boolean = False
        Dim StopPriceChanged As Boolean = False
        Dim QtyChanged As Boolean = False
        Dim OutTxt As String = ""

        ' If no order has this ID, the method does nothing and logs nothing.
        GFOrder = GFClient.Orders.Get(OrderID)
        If GFOrder IsNot Nothing Then
            GFOrderDraftBuilder = New ModifyOrderDraftBuilder
            ' The draft starts from the order's current values, so only the fields set below are
            ' changed.
            GFOrderDraftBuilder.FromOrder(GFOrder)

            OutTxt = "Revising Order " & Tag

            ' Only Limit orders compare against NewLimPrice, and only Stop orders against
            ' NewStopPrice. Other order types can only have their quantity changed. The prices are
            ' compared as Doubles with exact <>.
            If GFOrder.Type = OrderType.Limit Then
                If GFOrder.Price <> NewLimPrice Then
                    GFOrderDraftBuilder.WithPrice(NewLimPrice)
                    PriceChanged = True
                    OutTxt &= ", New limit price: " & CStr(NewLimPrice)
                End If
            End If
            If GFOrder.Type = OrderType.Stop Then
                If GFOrder.Price <> NewStopPrice Then
                    GFOrderDraftBuilder.WithPrice(NewStopPrice)
                    StopPriceChanged = True
                    OutTxt &= ", New stop price: " & CStr(NewStopPrice)
                End If
            End If
            If GFOrder.Quantity <> NewQty Then
                GFOrderDraftBuilder.WithQuantity(NewQty)
                QtyChanged = True
                OutTxt &= ", New Quantity: " & CStr(NewQty)
            End If
            ' A request is sent only when something differs. For example, a Limit order at 100.25
            ' for 2 contracts, called with 100.25 and a quantity of 3, sends a quantity change and
            ' logs "Revising Order <Tag>, New Quantity: 3".
            If PriceChanged Or StopPriceChanged Or QtyChanged Then

                GFOrderDraft = GFOrderDraftBuilder.Build
                GFClient.Orders.ModifyOrder(GFOrderDraft)
                RaiseEvent LogMsg(OutTxt)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Period is read as ticks if TickBars is set, which wins over SecondBars, as seconds if
    ''' SecondBars is set, and otherwise as minutes. With minutes, 1440 means daily, 10080 weekly
    ''' and 43200 monthly bars. History starts at StartDate.
    ''' </summary>
    Public Function SubscribeHist(XComm As Commodity, Period As Integer, StartDate As Date,
                                  Optional TickBars As Boolean = False, Optional Continuous As Boolean = False,
                                  Optional SecondBars As Boolean = False) As IBarSubscription
        RemoveHandler GFClient.Subscriptions.Bars.BarsReceived, AddressOf GFClient_OnBarsReceived
        AddHandler GFClient.Subscriptions.Bars.BarsReceived, AddressOf GFClient_OnBarsReceived
        Dim BarSub As IBarSubscription = Nothing

        If Not TickBars Then
            If Not SecondBars Then
                ' Any other minute value of 1440 or more, such as 2880, matches no branch and
                ' leaves BarSub as Nothing.
                If Period < 1440 Then
                    ' Intraday bars
                    BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.GFContract.ID, GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                                 GFClient.Subscriptions.Bars.Description.CreateMinutes(Period))
                ElseIf Period = 1440 Then
                    ' Daily bars
                    If Not Continuous Then
                        BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.GFContract.ID, GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                                 GFClient.Subscriptions.Bars.Description.CreateDays(1))
                    ElseIf XComm.ContGFContract IsNot Nothing Then
                        BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.ContGFContract.ID, GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                                 GFClient.Subscriptions.Bars.Description.CreateDays(1))
                    End If
                ElseIf Period = 10080 Then
                    ' weekly
                    If Not Continuous Then
                        BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.GFContract.ID,
                            GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                            GFClient.Subscriptions.Bars.Description.CreateWeeks(1))
                    ElseIf XComm.ContGFContract IsNot Nothing Then
                        BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.ContGFContract.ID,
                            GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                            GFClient.Subscriptions.Bars.Description.CreateWeeks(1))
                    End If
                ElseIf Period = 43200 Then
                    ' Monthly
                    If Not Continuous Then
                        BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.GFContract.ID,
                            GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                            GFClient.Subscriptions.Bars.Description.CreateMonths(1))
                    ElseIf XComm.ContGFContract IsNot Nothing Then
                        BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.ContGFContract.ID,
                            GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                            GFClient.Subscriptions.Bars.Description.CreateMonths(1))

                    End If
                End If
            Else
                BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.GFContract.ID, GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                         GFClient.Subscriptions.Bars.Description.CreateSeconds(Period))
            End If

        Else
            BarSub = GFClient.Subscriptions.Bars.Subscribe(XComm.GFContract.ID, GFClient.Subscriptions.Bars.Duration.Create(StartDate),
                         GFClient.Subscriptions.Bars.Description.CreateTicks(Period))
        End If

        ' Bar subscriptions are AutoUpdate, meaning that ongoing updates will happen automatically 
        ' once all the initial historical bars are loaded
        ' There is no need to call "Update" or re-subscribe to get updates for a subscription such 
        ' as this, only to set the duration back further in time.

        Dim len As Integer
        ' BarSub is appended and returned even when it is Nothing.
        If BarSubscriptions Is Nothing Then
            len = 0
        Else
            len = BarSubscriptions.Length
        End If
        ReDim Preserve BarSubscriptions(len)
        BarSubscriptions(len) = BarSub

        Return BarSub
    End Function

    ''' <summary>
    ''' Converts each received bar into an LAHist bar and raises BarUpdate once per bar, in the
    ''' order received.
    ''' </summary>
    Private Sub GFClient_OnBarsReceived(XClient As IGFClient, e As BarsReceivedEventArgs)
        Dim i As Integer, NewBar As LAHist.LAHist.Bar, HrDif As TimeSpan
        Dim LocalTZ As TimeZone = TimeZone.CurrentTimeZone
        Dim TotalBars = 0
        For i = 0 To UBound(e.Bars)
            ' Setting NewBar to Nothing starts each bar from default field values, so nothing
            ' carries over from the previous bar.
            NewBar = Nothing

            ' Daily, weekly and monthly bars keep only the calendar date, with no time-zone shift.
            ' Daily bars use the close date, while weekly and monthly bars use the open date.
            If e.Subscription.Description.Type = SubscriptionType.DailyBars Then
                NewBar.BarDtTm = e.Bars(i).CloseTimestamp.Date
            Else
                If e.Subscription.Description.Type = SubscriptionType.WeeklyBars Or e.Subscription.Description.Type = SubscriptionType.MonthlyBars Then
                    ' OpenTimestamp works, but CloseTimestamp would be preferred - however CloseTimestamp
                    ' on the last bar is almost always backwards, so open will do for now
                    NewBar.BarDtTm = e.Bars(i).OpenTimestamp.Date
                Else
                    ' The whole local offset is applied, so a +5:30 offset shifts intraday bars by
                    ' 5 hours 30 minutes. The offset is taken at each bar's own timestamp, so bars
                    ' on either side of a daylight-saving change get different shifts.
                    HrDif = LocalTZ.GetUtcOffset(e.Bars(i).OpenTimestamp)
                    NewBar.BarDtTm = e.Bars(i).OpenTimestamp.Add(HrDif)
                End If
            End If

            NewBar.Open = e.Bars(i).Open
            NewBar.High = e.Bars(i).High
            NewBar.Low = e.Bars(i).Low
            NewBar.Close = e.Bars(i).Close
            NewBar.Volume = e.Bars(i).Volume
            TotalBars += 1

            RaiseEvent BarUpdate(e.Subscription, NewBar)
        Next
    End Sub

    ''' <summary>
    ''' Reconnects with the context stored by the last Connect, without re-attaching any handlers.
    ''' </summary>
    Private Sub SimpleConnect()
        GFClient.Connection.Aggregate.Connect(ConnContext)
    End Sub
End Class
