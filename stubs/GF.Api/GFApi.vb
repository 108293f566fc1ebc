' STAND-IN for the broker's .NET client library GF.Api and for the broker's servers (sign-in,
' market data, orders), which can't be had here. It holds only the types and members that this
' project's code calls, and is an in-process market and account that works on the CSV files of a
' data folder: the folder named by the environment variable GF_API_DATA, else "data" beside
' GF.Api.dll (users, accounts, contracts, positions, orders, fills, ticks, dom; see the README).
' "seconds" in those files count from the moment of logon. Every event is raised inside
' Threading.Advance, on the thread that calls it.

Namespace GF.Api
    Public NotInheritable Class GFApi
        ''' <summary>A new client: not connected, with no data until a logon.</summary>
        Public Shared Function CreateClient() As IGFClient
            Return New Impl.GFClient
        End Function
    End Class

    Public Interface IGFClient
        ReadOnly Property Threading As ThreadingApi
        ReadOnly Property Connection As ConnectionApi
        ReadOnly Property Accounts As AccountsApi
        ReadOnly Property Orders As OrdersApi
        ReadOnly Property Contracts As ContractsApi
        ReadOnly Property Subscriptions As SubscriptionsApi
    End Interface

    Public Class ThreadingApi
        Private ReadOnly Client As Impl.GFClient
        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub
        ''' <summary>Does the queued work and whatever the clock has reached, raising the events.</summary>
        Public Sub Advance()
            Client.Advance()
        End Sub
    End Class
End Namespace

Namespace GF.Api.Connection
    ''' <summary>A logon: the host, port and UUID are not used by the stand-in.</summary>
    Public Class ConnectionContext
        Public ReadOnly Property User As String
        Public ReadOnly Property Password As String
        ''' <summary>
        ''' ForceUUID is dropped as well, so only the user and password are kept, and Answer checks
        ''' them against users.csv; the library itself uses the context to log on to the given host
        ''' and port.
        ''' </summary>
        Public Sub New(Host As String, Port As Integer, User As String, Password As String, UUID As String, ForceUUID As Boolean)
            Me.User = User
            Me.Password = Password
        End Sub
    End Class

    Public Enum DisconnectionReason
        Unknown
    End Enum

    Public Class LoginCompleteEventArgs
        Inherits EventArgs
    End Class
    Public Class LoginFailedEventArgs
        Inherits EventArgs
        Public Property FailReason As FailReason
    End Class
    Public Class DisconnectedEventArgs
        Inherits EventArgs
        Public Property Message As String
        Public Property Reason As DisconnectionReason
    End Class

    Public Class ConnectionApi
        Public ReadOnly Property Aggregate As AggregateConnection
        Friend Sub New(Client As Impl.GFClient)
            Aggregate = New AggregateConnection(Client)
        End Sub
    End Class

    Public Class AggregateConnection
        Private Enum ConnState
            Closed
            Connecting
            Connected
        End Enum
        Private ReadOnly Client As Impl.GFClient
        Private State As ConnState = ConnState.Closed
        Public Event LoginCompleted(Client As IGFClient, e As LoginCompleteEventArgs)
        Public Event LoginFailed(Client As IGFClient, e As LoginFailedEventArgs)
        Public Event Disconnected(Client As IGFClient, e As DisconnectedEventArgs)

        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub

        Public ReadOnly Property IsConnecting As Boolean
            Get
                Return State = ConnState.Connecting
            End Get
        End Property
        Public ReadOnly Property IsClosed As Boolean
            Get
                Return State = ConnState.Closed
            End Get
        End Property
        Friend ReadOnly Property IsConnected As Boolean
            Get
                Return State = ConnState.Connected
            End Get
        End Property

        ''' <summary>Starts a logon; the next Advance answers it.</summary>
        Public Sub Connect(Context As ConnectionContext)
            State = ConnState.Connecting
            Client.Queue.Enqueue(Sub() Answer(Context))
        End Sub

        Public Sub Disconnect()
            State = ConnState.Closed
        End Sub

        Private Sub Answer(Context As ConnectionContext)
            If State <> ConnState.Connecting Then Return ' disconnected meanwhile
            Dim Folder As String = Impl.GFClient.DataFolder()
            If Not Directory.Exists(Folder) Then
                Fail(FailReason.ConnectionError)
                Return
            End If
            Dim UserRow = Csv.Read(Folder, "users.csv").Find(Function(r) r("user") = Context.User AndAlso r("password") = Context.Password)
            If UserRow Is Nothing OrElse Context.Password = "" Then
                Fail(FailReason.InvalidUserOrPassword)
            ElseIf UserRow("status") <> "" Then
                Fail(CType([Enum].Parse(GetType(FailReason), UserRow("status")), FailReason))
            Else
                Client.LogOn(Folder, Context.User)
                State = ConnState.Connected
                RaiseEvent LoginCompleted(Client, New LoginCompleteEventArgs)
            End If
        End Sub

        Private Sub Fail(Reason As FailReason)
            State = ConnState.Closed
            RaiseEvent LoginFailed(Client, New LoginFailedEventArgs With {.FailReason = Reason})
        End Sub

        ''' <summary>While connected, a data folder that has gone is a dropped connection.</summary>
        Friend Sub CheckFolder()
            If State = ConnState.Connected AndAlso Not Directory.Exists(Client.Folder) Then
                State = ConnState.Closed
                RaiseEvent Disconnected(Client, New DisconnectedEventArgs With {.Message = "Connection lost", .Reason = DisconnectionReason.Unknown})
            End If
        End Sub
    End Class
End Namespace

Namespace GF.Api.Accounts
    Public Class AccountsApi
        Private ReadOnly Client As Impl.GFClient
        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub
        ''' <summary>The logged-on user's accounts.</summary>
        Public Function [Get]() As List(Of IAccount)
            Return New List(Of IAccount)(Client.AccountList)
        End Function
    End Class
End Namespace

Namespace GF.Api.Orders
    Public Class OrdersApi
        Private ReadOnly Client As Impl.GFClient
        Public Event OrderConfirmed(Client As IGFClient, e As OrderConfirmedEventArgs)
        Public Event OrderStateChanged(Client As IGFClient, e As OrderStateChangedEventArgs)
        Public Event OrderFilled(Client As IGFClient, e As OrderFilledEventArgs)

        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub

        ''' <summary>The orders of the user's accounts that have happened, sub-orders included.</summary>
        Public Function [Get]() As List(Of IOrder)
            Return New List(Of IOrder)(Client.OrderList)
        End Function
        Public Function [Get](ID As OrderID) As IOrder
            Return Client.OrderList.Find(Function(o) o.ID = ID)
        End Function

        ''' <summary>Cancels a working order (not fully filled, not cancelled) on the next Advance.</summary>
        Public Sub CancelOrder(ID As OrderID, Submission As SubmissionType, Comments As String, Tag As Object)
            Client.Queue.Enqueue(Sub()
                                     Dim Order As Impl.OrderImpl = Working(ID)
                                     If Order Is Nothing Then Return
                                     Order.Cancelled = True
                                     RaiseEvent OrderStateChanged(Client, New OrderStateChangedEventArgs With {.Order = Order})
                                 End Sub)
        End Sub

        ''' <summary>Gives a working order the draft's quantity and price on the next Advance.</summary>
        Public Sub ModifyOrder(Draft As ModifyOrderDraft)
            Client.Queue.Enqueue(Sub()
                                     Dim Order As Impl.OrderImpl = Working(Draft.OrderID)
                                     If Order Is Nothing Then Return
                                     Order.Quantity = Draft.Quantity
                                     Order.Price = Draft.Price
                                     RaiseEvent OrderStateChanged(Client, New OrderStateChangedEventArgs With {.Order = Order})
                                 End Sub)
        End Sub

        Private Function Working(ID As OrderID) As Impl.OrderImpl
            Dim Order = CType([Get](ID), Impl.OrderImpl)
            If Order Is Nothing OrElse Order.Cancelled OrElse Order.Fills.Sum(Function(f) f.Quantity) >= Order.Quantity Then Return Nothing
            Return Order
        End Function

        Friend Sub Confirmed(Order As IOrder)
            RaiseEvent OrderConfirmed(Client, New OrderConfirmedEventArgs With {.Order = Order})
        End Sub
        Friend Sub Filled(Order As IOrder)
            RaiseEvent OrderFilled(Client, New OrderFilledEventArgs With {.Order = Order})
        End Sub
    End Class
End Namespace

Namespace GF.Api.Contracts
    Public Class ContractsApi
        Public ReadOnly Property Groups As GroupsApi
        Public ReadOnly Property Base As BaseApi
        Public ReadOnly Property Lookup As LookupApi
        Friend Sub New(Client As Impl.GFClient)
            Groups = New GroupsApi(Client)
            Base = New BaseApi(Client)
            Lookup = New LookupApi(Client)
        End Sub
    End Class
End Namespace

Namespace GF.Api.Contracts.Groups
    Public Class GroupsApi
        Private ReadOnly Client As Impl.GFClient
        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub
        Public Function [Get]() As List(Of ContractGroup)
            Return New List(Of ContractGroup)(Client.GroupList)
        End Function
    End Class
End Namespace

Namespace GF.Api.Contracts.Base
    Public Class BaseApi
        Private ReadOnly Client As Impl.GFClient
        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub
        Public Function [Get]() As List(Of IBaseContract)
            Return New List(Of IBaseContract)(Client.BaseList)
        End Function
    End Class
End Namespace

Namespace GF.Api.Contracts.Lookup
    Public Class LookupApi
        Private ReadOnly Client As Impl.GFClient
        Private LastID As Integer
        Public Event SymbolLookupReceived(Client As IGFClient, e As SymbolLookupEventArgs)
        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub

        ''' <summary>The contracts whose base symbol contains the text, at most the result count,
        ''' raised on the next Advance with the ID returned here.</summary>
        Public Function ByCriteria(Request As SymbolLookupRequest) As SymbolLookupRequestID
            LastID += 1
            Dim ID As New SymbolLookupRequestID With {.Value = LastID}
            Client.Queue.Enqueue(Sub()
                                     Dim Found = Client.ContractList.Where(Function(c) c.BaseContract.Symbol.IndexOf(Request.BaseSymbol, StringComparison.OrdinalIgnoreCase) >= 0)
                                     RaiseEvent SymbolLookupReceived(Client, New SymbolLookupEventArgs With {
                                         .RequestID = ID, .Contracts = Found.Take(Request.ResultCount).Cast(Of IContract).ToList})
                                 End Sub)
            Return ID
        End Function
    End Class
End Namespace

Namespace GF.Api.Subscriptions
    Public Class SubscriptionsApi
        Public ReadOnly Property Price As PriceApi
        Public ReadOnly Property Dom As DomApi
        Public ReadOnly Property Bars As BarsApi
        Friend Sub New(Client As Impl.GFClient)
            Price = New PriceApi(Client)
            Dom = New DomApi(Client)
            Bars = New BarsApi(Client)
        End Sub
    End Class

    ''' <summary>One subscription to a contract; Unsubscribe stops its events.</summary>
    Friend Class Subscription
        Implements ITickSubscription, IDomSubscription, IBarSubscription
        Public Property Contract As IContract Implements ITickSubscription.Contract, IDomSubscription.Contract, IBarSubscription.Contract
        Public Property Description As BarDescription Implements IBarSubscription.Description
        Public Property Start As Date
        Public Property Sent As Integer ' bars sent so far
        Public Property Active As Boolean = True
        Public Sub Unsubscribe() Implements ITickSubscription.Unsubscribe, IDomSubscription.Unsubscribe, IBarSubscription.Unsubscribe
            Active = False
        End Sub
    End Class
End Namespace

Namespace GF.Api.Subscriptions.Ticks
    Public Class PriceApi
        Private ReadOnly Client As Impl.GFClient
        Private ReadOnly Subs As New List(Of Subscription) ' changed only inside Advance
        Public Event PriceTick(Client As IGFClient, e As PriceChangedEventArgs)
        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub

        ''' <summary>Raises PriceTick on the next Advance and at every later tick of the contract.</summary>
        Public Function Subscribe(ContractID As Integer) As ITickSubscription
            Dim S As New Subscription With {.Contract = Client.ContractByID(ContractID)}
            Client.Queue.Enqueue(Sub()
                                     Subs.Add(S)
                                     Send(S)
                                 End Sub)
            Return S
        End Function

        Friend Sub OnTicks(Contract As IContract)
            For Each S In Subs.Where(Function(x) x.Active AndAlso x.Contract Is Contract)
                Send(S)
            Next
        End Sub

        Private Sub Send(S As Subscription)
            If Not S.Active OrElse S.Contract Is Nothing Then Return
            Dim C = CType(S.Contract, Impl.ContractImpl)
            Dim Ticks = C.Ticks ' the day's ticks that have happened
            Dim P As New PriceData
            If Ticks.Count > 0 Then
                P.OpenPrice = Ticks(0).Price
                P.HighPrice = Ticks.Max(Function(t) t.Price)
                P.LowPrice = Ticks.Min(Function(t) t.Price)
                P.LastPrice = Ticks(Ticks.Count - 1).Price
                P.TotalVol = Ticks.Sum(Function(t) t.Volume)
                P.Change = P.LastPrice - P.OpenPrice
                P.LastDateTime = Ticks(Ticks.Count - 1).At
            End If
            If C.DOM.BidLevels.Count > 0 Then P.BidPrice = C.DOM.BidLevels(0)
            If C.DOM.AskLevels.Count > 0 Then P.AskPrice = C.DOM.AskLevels(0)
            RaiseEvent PriceTick(Client, New PriceChangedEventArgs With {.Contract = C, .Price = P})
        End Sub
    End Class
End Namespace

Namespace GF.Api.Subscriptions.Doms
    Public Class DomApi
        Private ReadOnly Client As Impl.GFClient
        Public Event DomChanged(Client As IGFClient, e As DomChangedEventArgs)
        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub

        ''' <summary>Raises DomChanged on the next Advance; the levels are in the contract's DOM.</summary>
        Public Function Subscribe(ContractID As Integer) As IDomSubscription
            Dim S As New Subscription With {.Contract = Client.ContractByID(ContractID)}
            Client.Queue.Enqueue(Sub()
                                     If S.Active AndAlso S.Contract IsNot Nothing Then RaiseEvent DomChanged(Client, New DomChangedEventArgs With {.Contract = S.Contract})
                                 End Sub)
            Return S
        End Function
    End Class
End Namespace

Namespace GF.Api.Subscriptions.Bars
    Public Class BarDurationFactory
        ''' <summary>Bars from this time on (a local time unless its Kind is Utc).</summary>
        Public Function Create(Start As Date) As BarDuration
            Return New BarDuration With {.Start = Start}
        End Function
    End Class

    Public Class BarDescriptionFactory
        Public Function CreateSeconds(Count As Integer) As BarDescription
            Return New BarDescription With {.Type = SubscriptionType.SecondBars, .Count = Count}
        End Function
        Public Function CreateMinutes(Count As Integer) As BarDescription
            Return New BarDescription With {.Type = SubscriptionType.MinuteBars, .Count = Count}
        End Function
        Public Function CreateDays(Count As Integer) As BarDescription
            Return New BarDescription With {.Type = SubscriptionType.DailyBars, .Count = Count}
        End Function
        Public Function CreateWeeks(Count As Integer) As BarDescription
            Return New BarDescription With {.Type = SubscriptionType.WeeklyBars, .Count = Count}
        End Function
        Public Function CreateMonths(Count As Integer) As BarDescription
            Return New BarDescription With {.Type = SubscriptionType.MonthlyBars, .Count = Count}
        End Function
        Public Function CreateTicks(Count As Integer) As BarDescription
            Return New BarDescription With {.Type = SubscriptionType.TickBars, .Count = Count}
        End Function
    End Class

    Public Class BarsApi
        Private ReadOnly Client As Impl.GFClient
        Private ReadOnly Subs As New List(Of Subscription) ' changed only inside Advance
        Public ReadOnly Property Duration As New BarDurationFactory
        Public ReadOnly Property Description As New BarDescriptionFactory
        Public Event BarsReceived(Client As IGFClient, e As BarsReceivedEventArgs)
        Friend Sub New(Client As Impl.GFClient)
            Me.Client = Client
        End Sub

        ''' <summary>Sends the bars built from the contract's ticks since the start on the next
        ''' Advance; as later ticks happen, sends the changed last bar and the new ones.</summary>
        Public Function Subscribe(ContractID As Integer, Duration As BarDuration, Description As BarDescription) As IBarSubscription
            Dim Start As Date = If(Duration.Start.Kind = DateTimeKind.Utc, Duration.Start, Duration.Start.ToUniversalTime)
            Dim S As New Subscription With {.Contract = Client.ContractByID(ContractID), .Description = Description,
                                            .Start = Date.SpecifyKind(Start, DateTimeKind.Unspecified)}
            Client.Queue.Enqueue(Sub()
                                     Subs.Add(S)
                                     Send(S)
                                 End Sub)
            Return S
        End Function

        Friend Sub OnTicks(Contract As IContract)
            For Each S In Subs.Where(Function(x) x.Contract Is Contract)
                Send(S)
            Next
        End Sub

        Private Sub Send(S As Subscription)
            If Not S.Active OrElse S.Contract Is Nothing Then Return
            Dim Built As List(Of Bar) = Build(S)
            Dim First As Integer = Math.Max(S.Sent - 1, 0)
            S.Sent = Built.Count
            If Built.Count > First Then
                RaiseEvent BarsReceived(Client, New BarsReceivedEventArgs With {.Subscription = S, .Bars = Built.Skip(First).ToArray})
            End If
        End Sub

        Private Shared Function Build(S As Subscription) As List(Of Bar)
            Dim Result As New List(Of Bar), B As Bar = Nothing, N As Integer = S.Description.Count, InBar As Integer = 0
            For Each T In CType(S.Contract, Impl.ContractImpl).Ticks.Where(Function(x) x.At >= S.Start)
                If S.Description.Type = SubscriptionType.TickBars Then
                    ' A tick bar spans its N ticks.
                    If B Is Nothing OrElse InBar = N Then
                        B = New Bar With {.OpenTimestamp = T.At, .Open = T.Price, .High = T.Price, .Low = T.Price}
                        Result.Add(B)
                        InBar = 0
                    End If
                    InBar += 1
                    B.CloseTimestamp = T.At
                Else
                    Dim Open As Date = BarOpen(T.At, S.Description.Type, N)
                    If B Is Nothing OrElse B.OpenTimestamp <> Open Then
                        B = New Bar With {.OpenTimestamp = Open, .CloseTimestamp = BarClose(Open, S.Description.Type, N),
                                          .Open = T.Price, .High = T.Price, .Low = T.Price}
                        Result.Add(B)
                    End If
                End If
                B.High = Math.Max(B.High, T.Price)
                B.Low = Math.Min(B.Low, T.Price)
                B.Close = T.Price
                B.Volume += T.Volume
            Next
            Return Result
        End Function

        ''' <summary>The start of the bar holding time T, by the UTC calendar. Date.MinValue is a
        ''' Monday, so weeks run Monday to Sunday.</summary>
        Private Shared Function BarOpen(T As Date, Type As SubscriptionType, N As Integer) As Date
            Dim Span As TimeSpan
            Select Case Type
                Case SubscriptionType.SecondBars : Span = TimeSpan.FromSeconds(N)
                Case SubscriptionType.MinuteBars : Span = TimeSpan.FromMinutes(N)
                Case SubscriptionType.DailyBars : Span = TimeSpan.FromDays(N)
                Case SubscriptionType.WeeklyBars : Span = TimeSpan.FromDays(7 * N)
                Case Else ' months
                    Dim Months As Integer = ((T.Year - 1) * 12 + T.Month - 1) \ N * N
                    Return New Date(Months \ 12 + 1, Months Mod 12 + 1, 1)
            End Select
            Return New Date(T.Ticks - T.Ticks Mod Span.Ticks)
        End Function

        ''' <summary>The last instant of the bar that opens at Open (one tick before the next bar).</summary>
        Private Shared Function BarClose(Open As Date, Type As SubscriptionType, N As Integer) As Date
            Select Case Type
                Case SubscriptionType.SecondBars : Open = Open.AddSeconds(N)
                Case SubscriptionType.MinuteBars : Open = Open.AddMinutes(N)
                Case SubscriptionType.DailyBars : Open = Open.AddDays(N)
                Case SubscriptionType.WeeklyBars : Open = Open.AddDays(7 * N)
                Case Else : Open = Open.AddMonths(N)
            End Select
            Return Open.AddTicks(-1)
        End Function
    End Class
End Namespace

Namespace GF.Api.Impl
    ''' <summary>The client and the market behind it: the data read at logon and the clock that
    ''' makes later orders, fills and ticks happen.</summary>
    Friend Class GFClient
        Implements IGFClient
        Public ReadOnly Property Threading As ThreadingApi Implements IGFClient.Threading
        Public ReadOnly Property Connection As ConnectionApi Implements IGFClient.Connection
        Public ReadOnly Property Accounts As AccountsApi Implements IGFClient.Accounts
        Public ReadOnly Property Orders As OrdersApi Implements IGFClient.Orders
        Public ReadOnly Property Contracts As ContractsApi Implements IGFClient.Contracts
        Public ReadOnly Property Subscriptions As SubscriptionsApi Implements IGFClient.Subscriptions

        ''' <summary>Work for the next Advance (answers to calls made on any thread).</summary>
        Public ReadOnly Queue As New ConcurrentQueue(Of Action)
        Public Folder As String, User As String
        Private LogonTime As Date
        ' Replaced, never changed in place, so callers on other threads can walk them.
        Public AccountList As New List(Of IAccount)
        Public GroupList As New List(Of ContractGroup)
        Public BaseList As New List(Of IBaseContract)
        Public ContractList As New List(Of ContractImpl)
        Public OrderList As New List(Of IOrder) ' the orders that have happened
        Private Pending As New List(Of OrderImpl) ' orders, then fills and ticks still to happen
        Private PendingFills As New List(Of FillImpl)
        Private PendingTicks As New List(Of TickRow)

        Public Sub New()
            Threading = New ThreadingApi(Me)
            Connection = New ConnectionApi(Me)
            Accounts = New AccountsApi(Me)
            Orders = New OrdersApi(Me)
            Contracts = New ContractsApi(Me)
            Subscriptions = New SubscriptionsApi(Me)
        End Sub

        Public Shared Function DataFolder() As String
            Dim Folder As String = Environment.GetEnvironmentVariable("GF_API_DATA")
            If String.IsNullOrEmpty(Folder) Then Folder = Path.Combine(Path.GetDirectoryName(GetType(GFClient).Assembly.Location), "data")
            Return Folder
        End Function

        Public Function ContractByID(ID As Integer) As ContractImpl
            Return ContractList.Find(Function(c) c.ID = ID)
        End Function

        Public Sub Advance()
            Dim Work As Action = Nothing
            Do While Queue.TryDequeue(Work)
                Work()
            Loop
            Connection.Aggregate.CheckFolder()
            If Connection.Aggregate.IsConnected Then Happen(UtcNow(), True)
        End Sub

        Private Shared Function UtcNow() As Date
            ' Timestamps are UTC values of Kind Unspecified.
            Return Date.SpecifyKind(Date.UtcNow, DateTimeKind.Unspecified)
        End Function

        ''' <summary>Reads the data folder for a user who logs on (a reconnect of the same user keeps
        ''' the session); what is stamped at logon or earlier has happened.</summary>
        Public Sub LogOn(NewFolder As String, NewUser As String)
            If NewFolder = Folder AndAlso NewUser = User Then Return
            Folder = NewFolder : User = NewUser : LogonTime = UtcNow()

            Dim Groups As New Dictionary(Of String, ContractGroup)
            Dim Bases As New Dictionary(Of String, BaseContractImpl)
            Dim Contracts As New List(Of ContractImpl)
            For Each R In Csv.Read(Folder, "contracts.csv")
                If Not Groups.ContainsKey(R("group")) Then Groups(R("group")) = New ContractGroup With {.Name = R("group")}
                If Not Bases.ContainsKey(R("base_symbol")) Then
                    Bases(R("base_symbol")) = New BaseContractImpl With {.Symbol = R("base_symbol"), .Name = R("base_name"),
                        .IsFuture = CBool(R("is_future")), .ContractGroup = Groups(R("group"))}
                End If
                Contracts.Add(New ContractImpl With {.ID = CInt(R("id")), .Symbol = R("symbol"), .BaseContract = Bases(R("base_symbol")),
                              .TickSize = Csv.Num(R("tick_size")), .PriceFormat = CInt(R("price_format"))})
            Next
            ContractList = Contracts
            GroupList = Groups.Values.ToList
            BaseList = Bases.Values.Cast(Of IBaseContract).ToList
            For Each R In Csv.Read(Folder, "dom.csv")
                Dim C = ContractList.Find(Function(x) x.Symbol = R("symbol"))
                If C Is Nothing Then Continue For
                If R("side") = "Ask" Then
                    C.DOM.AskLevels.Add(Csv.Num(R("price"))) : C.DOM.AskSizes.Add(CInt(R("size")))
                Else
                    C.DOM.BidLevels.Add(Csv.Num(R("price"))) : C.DOM.BidSizes.Add(CInt(R("size")))
                End If
            Next

            Dim Accts As New List(Of AccountImpl)
            For Each R In Csv.Read(Folder, "accounts.csv").Where(Function(x) x("user") = User)
                Accts.Add(New AccountImpl With {.Name = R("account")})
            Next
            For Each R In Csv.Read(Folder, "positions.csv")
                Dim A = Accts.Find(Function(x) x.Name = R("account"))
                If A IsNot Nothing Then A.Positions.Add(New PositionImpl With {.Contract = ContractList.Find(Function(x) x.Symbol = R("symbol")),
                                                          .PrevQuantity = CInt(R("prev_qty")), .PrevPrice = Csv.Num(R("prev_price"))})
            Next
            AccountList = Accts.Cast(Of IAccount).ToList

            Dim AllOrders As New List(Of OrderImpl)
            For Each R In Csv.Read(Folder, "orders.csv")
                Dim A = Accts.Find(Function(x) x.Name = R("account"))
                If A Is Nothing Then Continue For
                AllOrders.Add(New OrderImpl With {.ID = New OrderID With {.Value = CInt(R("id"))}, .Account = A,
                    .Contract = ContractList.Find(Function(x) x.Symbol = R("symbol")),
                    .Side = CType([Enum].Parse(GetType(OrderSide), R("side")), OrderSide),
                    .Type = CType([Enum].Parse(GetType(OrderType), R("type")), OrderType),
                    .Quantity = CInt(R("quantity")), .Price = Csv.Num(R("price")),
                    .Timestamp = LogonTime.AddSeconds(Csv.Num(R("seconds"))), .ParentID = R("parent")})
            Next
            Pending = AllOrders.OrderBy(Function(o) o.Timestamp).ToList
            OrderList = New List(Of IOrder)
            PendingFills = (From R In Csv.Read(Folder, "fills.csv")
                            Let O = AllOrders.Find(Function(x) x.ID.Value = CInt(R("order_id")))
                            Where O IsNot Nothing
                            Select New FillImpl With {.Order = O, .Timestamp = LogonTime.AddSeconds(Csv.Num(R("seconds"))),
                                                      .Quantity = CInt(R("quantity")), .Price = Csv.Num(R("price"))}).OrderBy(Function(f) f.Timestamp).ToList
            PendingTicks = (From R In Csv.Read(Folder, "ticks.csv")
                            Let C = ContractList.Find(Function(x) x.Symbol = R("symbol"))
                            Where C IsNot Nothing
                            Select New TickRow With {.Contract = C, .At = LogonTime.AddSeconds(Csv.Num(R("seconds"))),
                                                     .Price = Csv.Num(R("price")), .Volume = CInt(R("volume"))}).OrderBy(Function(t) t.At).ToList
            Happen(LogonTime, False)
        End Sub

        ''' <summary>Makes the orders, fills and ticks stamped up to Now happen, raising their events
        ''' when Raise is set.</summary>
        Private Sub Happen(Now As Date, Raise As Boolean)
            Do While Pending.Count > 0 AndAlso Pending(0).Timestamp <= Now
                Dim O As OrderImpl = Pending(0)
                Pending.RemoveAt(0)
                OrderList = Plus(OrderList, O)
                Dim Parent = CType(OrderList.Find(Function(x) x.ID.Value.ToString = O.ParentID), OrderImpl)
                If Parent IsNot Nothing Then Parent.SubOrders = Plus(Parent.SubOrders, O)
                If Raise Then Orders.Confirmed(O)
            Loop
            ' A fill waits for its order to happen; a cancelled order gets no more fills.
            For Each F In PendingFills.Where(Function(x) x.Timestamp <= Now AndAlso Not Pending.Contains(x.Order)).ToList
                PendingFills.Remove(F)
                If F.Order.Cancelled Then Continue For
                F.Order.Fills = Plus(F.Order.Fills, F)
                If Raise Then Orders.Filled(F.Order)
            Next
            Dim Changed As New HashSet(Of ContractImpl)
            Do While PendingTicks.Count > 0 AndAlso PendingTicks(0).At <= Now
                Dim T As TickRow = PendingTicks(0)
                PendingTicks.RemoveAt(0)
                T.Contract.Ticks = Plus(T.Contract.Ticks, T)
                Changed.Add(T.Contract)
            Loop
            If Not Raise Then Return
            For Each C In Changed
                Subscriptions.Price.OnTicks(C)
                Subscriptions.Bars.OnTicks(C)
            Next
        End Sub

        Private Shared Function Plus(Of T)(List As List(Of T), Item As T) As List(Of T)
            Dim Copy As New List(Of T)(List)
            Copy.Add(Item)
            Return Copy
        End Function
    End Class

    Friend Class TickRow
        Public Contract As ContractImpl, At As Date, Price As Double, Volume As Integer
    End Class

    Friend Class ContractImpl
        Implements IContract
        Public Property ID As Integer Implements IContract.ID
        Public Property Symbol As String Implements IContract.Symbol
        Public Property BaseContract As IBaseContract Implements IContract.BaseContract
        Public Property TickSize As Double Implements IContract.TickSize
        Public Property PriceFormat As Integer Implements IContract.PriceFormat
        Public Property DOM As New Dom Implements IContract.DOM
        Public Ticks As New List(Of TickRow) ' the day's ticks that have happened
        Public Function PriceToString(Price As Double) As String Implements IContract.PriceToString
            If PriceFormat >= 0 Then Return Price.ToString("F" & PriceFormat, Globalization.CultureInfo.InvariantCulture)
            ' Fractions: 1/-PriceFormat parts after a quote, e.g. 110'16 for 110.5 in 32nds.
            Dim Whole As Double = Math.Floor(Price)
            Return Whole.ToString("0") & "'" & Math.Round((Price - Whole) * -PriceFormat).ToString("00")
        End Function
        Public Overrides Function ToString() As String
            Return Symbol
        End Function
    End Class

    Friend Class BaseContractImpl
        Implements IBaseContract
        Public Property Symbol As String Implements IBaseContract.Symbol
        Public Property Name As String Implements IBaseContract.Name
        Public Property IsFuture As Boolean Implements IBaseContract.IsFuture
        Public Property ContractGroup As ContractGroup Implements IBaseContract.ContractGroup
        Public Overrides Function ToString() As String
            Return Symbol
        End Function
    End Class

    Friend Class AccountImpl
        Implements IAccount
        Public Name As String
        Public Property Positions As New List(Of IPosition) Implements IAccount.Positions
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Friend Class PositionImpl
        Implements IPosition
        Public Property Contract As IContract Implements IPosition.Contract
        Public Property PrevQuantity As Integer Implements IPosition.PrevQuantity
        Public Property PrevPrice As Double Implements IPosition.PrevPrice
    End Class

    Friend Class OrderImpl
        Implements IOrder
        Public Property ID As OrderID Implements IOrder.ID
        Public Property Account As IAccount Implements IOrder.Account
        Public Property Contract As IContract Implements IOrder.Contract
        Public Property Side As OrderSide Implements IOrder.Side
        Public Property Type As OrderType Implements IOrder.Type
        Public Property Quantity As Integer Implements IOrder.Quantity
        Public Property Price As Double Implements IOrder.Price
        Public Property Timestamp As Date Implements IOrder.Timestamp
        Public Property SubOrders As New List(Of IOrder) Implements IOrder.SubOrders
        Public Property Fills As New List(Of IFill) Implements IOrder.Fills
        Public ParentID As String, Cancelled As Boolean
        Public Overrides Function ToString() As String
            Return ID.ToString
        End Function
    End Class

    Friend Class FillImpl
        Implements IFill
        Public Order As OrderImpl
        Public Property Timestamp As Date Implements IFill.Timestamp
        Public Property Quantity As Integer Implements IFill.Quantity
        Public Property Price As Double Implements IFill.Price
    End Class
End Namespace
