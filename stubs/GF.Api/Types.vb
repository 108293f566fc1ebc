' Stand-in for the broker's client library GF.Api (see GFApi.vb): the value types, interfaces and
' event arguments that the program uses, each in the namespace the program imports it from.

Namespace GF.Api.Values.Users
    ''' <summary>Why a logon failed (users.csv status names one of these).</summary>
    Public Enum FailReason
        ConnectionError
        Disabled
        DisconnectedByAdmin
        DisconnectedByOwner
        Expired
        InvalidClientVersion
        InvalidUserOrPassword
        LaggedLogon
        Locked
        PasswordExpired
        SessionOpenError
        SoftwareNotPermitted
        UserAlreadyConnected
    End Enum
End Namespace

Namespace GF.Api.Values.Orders
    Public Enum OrderSide
        Buy
        Sell
        SellShort
        CoverShort
    End Enum

    Public Enum OrderType
        Market
        Limit
        [Stop]
    End Enum

    Public Enum SubmissionType
        Normal
    End Enum
End Namespace

Namespace GF.Api.Values.Contracts.Lookup
    Public Enum TextSearchMode
        Contains
    End Enum
End Namespace

Namespace GF.Api.Values.Subscriptions
    ''' <summary>The kind of bars a bar subscription builds.</summary>
    Public Enum SubscriptionType
        SecondBars
        MinuteBars
        DailyBars
        WeeklyBars
        MonthlyBars
        TickBars
    End Enum
End Namespace

Namespace GF.Api.Contracts.Groups
    Public Class ContractGroup
        Public Property Name As String
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace

Namespace GF.Api.Contracts.Base
    Public Interface IBaseContract
        ReadOnly Property Symbol As String
        ReadOnly Property Name As String
        ReadOnly Property IsFuture As Boolean
        ReadOnly Property ContractGroup As Groups.ContractGroup
    End Interface
End Namespace

Namespace GF.Api.Contracts
    Public Interface IContract
        ReadOnly Property ID As Integer
        ReadOnly Property Symbol As String
        ReadOnly Property BaseContract As Base.IBaseContract
        ReadOnly Property TickSize As Double
        ''' <summary>Decimals shown when 0 or more; when negative, the price is shown in 1/-n fractions.</summary>
        ReadOnly Property PriceFormat As Integer
        Function PriceToString(Price As Double) As String
        ''' <summary>The contract's depth of market (dom.csv).</summary>
        ReadOnly Property DOM As Subscriptions.Doms.Dom
    End Interface
End Namespace

Namespace GF.Api.Contracts.Lookup
    Public Structure SymbolLookupRequestID
        Public Value As Integer
        Public Shared Operator =(a As SymbolLookupRequestID, b As SymbolLookupRequestID) As Boolean
            Return a.Value = b.Value
        End Operator
        Public Shared Operator <>(a As SymbolLookupRequestID, b As SymbolLookupRequestID) As Boolean
            Return a.Value <> b.Value
        End Operator
        Public Overrides Function ToString() As String
            Return Value.ToString
        End Function
    End Structure

    Public Class SymbolLookupEventArgs
        Inherits EventArgs
        Public Property RequestID As SymbolLookupRequestID
        Public Property Contracts As List(Of IContract)
    End Class
End Namespace

Namespace GF.Api.Contracts.Lookup.Request
    Public Class SymbolLookupRequest
        Public Property BaseSymbol As String = ""
        Public Property Mode As Values.Contracts.Lookup.TextSearchMode
        Public Property ResultCount As Integer = Integer.MaxValue
    End Class

    Public Class SymbolLookupRequestBuilder
        Private ReadOnly Req As New SymbolLookupRequest
        Public Function WithBaseSymbol(Text As String, Mode As Values.Contracts.Lookup.TextSearchMode) As SymbolLookupRequestBuilder
            Req.BaseSymbol = Text
            Req.Mode = Mode
            Return Me
        End Function
        Public Function WithResultCount(Count As Integer) As SymbolLookupRequestBuilder
            Req.ResultCount = Count
            Return Me
        End Function
        Public Function Build() As SymbolLookupRequest
            Return Req
        End Function
    End Class
End Namespace

Namespace GF.Api.Accounts
    Public Interface IAccount
        ''' <summary>Positions carried in from the previous session (positions.csv).</summary>
        ReadOnly Property Positions As List(Of IPosition)
    End Interface

    Public Interface IPosition
        ReadOnly Property Contract As IContract
        ''' <summary>Signed quantity: more than 0 long, less than 0 short.</summary>
        ReadOnly Property PrevQuantity As Integer
        ReadOnly Property PrevPrice As Double
    End Interface
End Namespace

Namespace GF.Api.Orders
    Public Structure OrderID
        Public Value As Integer
        Public Shared Operator =(a As OrderID, b As OrderID) As Boolean
            Return a.Value = b.Value
        End Operator
        Public Shared Operator <>(a As OrderID, b As OrderID) As Boolean
            Return a.Value <> b.Value
        End Operator
        Public Overrides Function ToString() As String
            Return Value.ToString
        End Function
    End Structure

    Public Interface IOrder
        ReadOnly Property ID As OrderID
        ReadOnly Property Account As IAccount
        ReadOnly Property Contract As IContract
        ReadOnly Property Side As OrderSide
        ReadOnly Property Type As OrderType
        ReadOnly Property Quantity As Integer
        ''' <summary>The limit or stop price (0 for a market order).</summary>
        ReadOnly Property Price As Double
        ''' <summary>When the order was placed (UTC).</summary>
        ReadOnly Property Timestamp As Date
        ReadOnly Property SubOrders As List(Of IOrder)
        ReadOnly Property Fills As List(Of Fills.IFill)
    End Interface

    Public Class OrderEventArgs
        Inherits EventArgs
        Public Property Order As IOrder
    End Class
    Public Class OrderConfirmedEventArgs
        Inherits OrderEventArgs
    End Class
    Public Class OrderStateChangedEventArgs
        Inherits OrderEventArgs
    End Class
    Public Class OrderFilledEventArgs
        Inherits OrderEventArgs
    End Class
End Namespace

Namespace GF.Api.Orders.Fills
    Public Interface IFill
        ''' <summary>When the fill happened (UTC).</summary>
        ReadOnly Property Timestamp As Date
        ReadOnly Property Quantity As Integer
        ReadOnly Property Price As Double
    End Interface
End Namespace

Namespace GF.Api.Orders.Drafts
    Public Class ModifyOrderDraft
        Public Property OrderID As OrderID
        Public Property Quantity As Integer
        Public Property Price As Double
    End Class

    Public Class ModifyOrderDraftBuilder
        Private ReadOnly Draft As New ModifyOrderDraft
        ''' <summary>Starts from the order's current quantity and price.</summary>
        Public Function FromOrder(Order As IOrder) As ModifyOrderDraftBuilder
            Draft.OrderID = Order.ID
            Draft.Quantity = Order.Quantity
            Draft.Price = Order.Price
            Return Me
        End Function
        Public Function WithPrice(Price As Double) As ModifyOrderDraftBuilder
            Draft.Price = Price
            Return Me
        End Function
        Public Function WithQuantity(Quantity As Integer) As ModifyOrderDraftBuilder
            Draft.Quantity = Quantity
            Return Me
        End Function
        Public Function Build() As ModifyOrderDraft
            Return Draft
        End Function
    End Class
End Namespace

Namespace GF.Api.Subscriptions.Ticks
    Public Interface ITickSubscription
        ReadOnly Property Contract As IContract
        Sub Unsubscribe()
    End Interface

    ''' <summary>The day's figures so far for one contract.</summary>
    Public Class PriceData
        Public Property OpenPrice As Double
        Public Property HighPrice As Double
        Public Property LowPrice As Double
        Public Property LastPrice As Double
        Public Property BidPrice As Double
        Public Property AskPrice As Double
        Public Property TotalVol As Integer
        Public Property Change As Double
        Public Property LastDateTime As Date
    End Class

    Public Class PriceChangedEventArgs
        Inherits EventArgs
        Public Property Contract As IContract
        Public Property Price As PriceData
    End Class
End Namespace

Namespace GF.Api.Subscriptions.Doms
    Public Interface IDomSubscription
        ReadOnly Property Contract As IContract
        Sub Unsubscribe()
    End Interface

    ''' <summary>Ask and bid levels, best first, with their sizes in step.</summary>
    Public Class Dom
        Public Property AskLevels As New List(Of Double)
        Public Property AskSizes As New List(Of Integer)
        Public Property BidLevels As New List(Of Double)
        Public Property BidSizes As New List(Of Integer)
    End Class

    Public Class DomChangedEventArgs
        Inherits EventArgs
        Public Property Contract As IContract
    End Class
End Namespace

Namespace GF.Api.Subscriptions.Bars
    Public Interface IBarSubscription
        ReadOnly Property Contract As IContract
        ReadOnly Property Description As BarDescription
        Sub Unsubscribe()
    End Interface

    ''' <summary>What bars to build: Type and Count (seconds, minutes, days, weeks, months or ticks per bar).</summary>
    Public Class BarDescription
        Public Property Type As SubscriptionType
        Public Property Count As Integer
    End Class

    ''' <summary>How far back the bars start.</summary>
    Public Class BarDuration
        Public Property Start As Date
    End Class

    ''' <summary>One bar; OpenTimestamp and CloseTimestamp are its UTC bounds (first and last instant;
    ''' a tick bar's first and last tick).</summary>
    Public Class Bar
        Public Property OpenTimestamp As Date
        Public Property CloseTimestamp As Date
        Public Property Open As Double
        Public Property High As Double
        Public Property Low As Double
        Public Property Close As Double
        Public Property Volume As Integer
    End Class

    Public Class BarsReceivedEventArgs
        Inherits EventArgs
        Public Property Subscription As IBarSubscription
        Public Property Bars As Bar()
    End Class
End Namespace
