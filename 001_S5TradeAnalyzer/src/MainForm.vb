''' <summary>
''' The main window. SignIn creates it and logs on through its GFXFace; once connected it shows
''' itself, and the user picks an account and a contract and opens that contract's Trade Summary.
''' GFAPI raises its events on its timer's thread while holding APILock, so every handler below
''' hands its work to the UI thread with BeginInvoke, and calls into GFXFace from the UI thread
''' hold APILock.
''' </summary>
Public Class MainForm
    Public InSession As Boolean = False
    ''' <summary>
    ''' Run sequence, three digits; SignIn reads and writes it in parms1.txt.
    ''' </summary>
    Public PgmSeq As String = "000"
    Public GFUserID As String = ""
    Public WithEvents GFXFace As GFAPI
    ''' <summary>
    ''' Set by SignIn's Cancel; the next timer tick ends the program.
    ''' </summary>
    Public Shutdwnprog As Boolean = False
    Public Comms As New CommodityClass
    Public Logger As Logger.Logger
    Public SavedMkts As SavedMktClass
    Public Ords As New List(Of IOrder)
    Public GFAccount As IAccount
    ''' <summary>
    ''' Keys (symbol-yyyyMMdd-HHmm) of the minutes whose second bars have been requested.
    ''' </summary>
    Public SecHistReqs As New Collection

    Public Event LoginFail(Reason As String)
    Public Event ShutDown()
    ''' <summary>
    ''' Asks every open Trade Summary to close.
    ''' </summary>
    Public Event TSShutdown()
    ''' <summary>
    ''' Raised every second; every open Trade Summary refreshes on it.
    ''' </summary>
    Public Event TimerPop()
    ''' <summary>
    ''' Raised when the account changes; every open Trade Summary starts afresh on it.
    ''' </summary>
    Public Event AccountChanged()

    Private LookUpReqID As SymbolLookupRequestID

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Logger = New Logger.Logger(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData)
        SavedMkts = New SavedMktClass
        GFXFace = New GFAPI(My.Settings.API_UUID, My.Settings.Demo_UUID, My.Settings.Live_UUID)
        ' The window stays hidden until the logon succeeds, but BeginInvoke needs its handle.
        Dim Hndl As IntPtr = Me.Handle
    End Sub

    ''' <summary>
    ''' The market name of a contract, e.g. "E-mini S&amp;P 500".
    ''' </summary>
    Public Function MarketName(ByVal XContract As IContract) As String
        Return XContract.BaseContract.Name
    End Function

    Private Sub GFXFace_Connected() Handles GFXFace.Connected
        Me.BeginInvoke(New MethodInvoker(AddressOf StartSession))
    End Sub

    ''' <summary>
    ''' Reads the accounts, orders and contract groups and shows the window. SignIn's timer sees
    ''' InSession and fades itself out.
    ''' </summary>
    Private Sub StartSession()
        Dim Accounts As List(Of IAccount)
        Dim Groups As List(Of ContractGroup)

        If InSession Then Exit Sub
        InSession = True
        SyncLock GFXFace.APILock
            Accounts = GFXFace.GetAccounts()
            Ords = GFXFace.GetGFOrders()
            Groups = GFXFace.GetGroups()
        End SyncLock

        CBAccount.Items.Clear()
        For Each XAccount As IAccount In Accounts
            CBAccount.Items.Add(XAccount)
        Next
        If CBAccount.Items.Count > 0 Then CBAccount.SelectedIndex = 0

        CBGroup.Items.Clear()
        For Each XGroup As ContractGroup In Groups
            CBGroup.Items.Add(XGroup)
        Next

        LblStatus.Text = "Signed on as " + GFUserID
        Logger.logger("Signed on as " + GFUserID + ", run " + PgmSeq)
        Me.Show()
    End Sub

    Private Sub GFXFace_LoginFailed(Reason As String) Handles GFXFace.LoginFailed
        Me.BeginInvoke(New MethodInvoker(Sub() RaiseEvent LoginFail(Reason)))
    End Sub

    Private Sub GFXFace_Disconnected(Msg As String, Reason As String) Handles GFXFace.Disconnected
        Logger.logger("Disconnected: " + Msg + " (" + Reason + ")")
    End Sub

    Private Sub GFXFace_LogMsg(Message As String) Handles GFXFace.LogMsg
        Logger.logger(Message)
    End Sub

    Private Sub GFXFace_OrderEvent(GFOrd As IOrder) Handles GFXFace.OrderConfirm, GFXFace.OrderUpdate, GFXFace.OrderFilled
        Me.BeginInvoke(New MethodInvoker(AddressOf RefreshOrders))
    End Sub

    Private Sub RefreshOrders()
        SyncLock GFXFace.APILock
            Ords = GFXFace.GetGFOrders()
        End SyncLock
    End Sub

    Private Sub GFXFace_BarUpdate(Subscription As IBarSubscription, Bar As LAHist.LAHist.Bar) Handles GFXFace.BarUpdate
        Me.BeginInvoke(New MethodInvoker(Sub() AddBarToHist(Subscription, Bar)))
    End Sub

    ''' <summary>
    ''' Puts a bar into the history of its subscription's contract: second bars into SecHist,
    ''' minute bars into MinHist. A bar of a time already held replaces it.
    ''' </summary>
    Private Sub AddBarToHist(ByVal Subscription As IBarSubscription, ByVal Bar As LAHist.LAHist.Bar)
        Dim xcomm As Commodity
        Dim SecBar As SecondHistory.SecondHistory.Bar

        If Subscription Is Nothing Then Exit Sub
        If Not Comms.CommodityList.Contains(Subscription.Contract.Symbol) Then Exit Sub
        xcomm = CType(Comms.CommodityList(Subscription.Contract.Symbol), Commodity)

        Select Case Subscription.Description.Type
            Case SubscriptionType.SecondBars
                SecBar.BarDtTm = Bar.BarDtTm
                SecBar.Open = Bar.Open
                SecBar.High = Bar.High
                SecBar.Low = Bar.Low
                SecBar.Close = Bar.Close
                SecBar.Volume = Bar.Volume
                xcomm.SecHist.AddBar(SecBar, True)
            Case SubscriptionType.MinuteBars
                xcomm.MinHist.AddBar(Bar, True)
        End Select
    End Sub

    Private Sub GFXFace_LookUpResults(ReqID As SymbolLookupRequestID, Contracts As List(Of IContract)) Handles GFXFace.LookUpResults
        Me.BeginInvoke(New MethodInvoker(Sub() ShowContracts(ReqID, Contracts)))
    End Sub

    ''' <summary>
    ''' Fills the contract combo from the results of the last lookup; results of earlier lookups
    ''' are ignored.
    ''' </summary>
    Private Sub ShowContracts(ByVal ReqID As SymbolLookupRequestID, ByVal Contracts As List(Of IContract))
        If Not ReqID.Equals(LookUpReqID) Then Exit Sub
        CBContract.Items.Clear()
        For Each XContract As IContract In Contracts
            CBContract.Items.Add(XContract)
        Next
        If CBContract.Items.Count > 0 Then CBContract.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The open Trade Summaries follow the chosen account, its carried-in positions included, and
    ''' drop the trades of the account before.
    ''' </summary>
    Private Sub CBAccount_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CBAccount.SelectedIndexChanged
        GFAccount = CType(CBAccount.SelectedItem, IAccount)
        For Each xcomm As Commodity In Comms.CommodityList
            SetPrevPos(xcomm)
            xcomm.Trades = New TradeClass.TradeList
        Next
        RaiseEvent AccountChanged()
    End Sub

    ''' <summary>
    ''' Sets the commodity's carried-in position and entry price from the chosen account's
    ''' positions; 0 when it has none.
    ''' </summary>
    Private Sub SetPrevPos(ByVal xcomm As Commodity)
        xcomm.PrevPos = 0
        xcomm.PrevEntryPrice = 0
        For Each XPos As IPosition In GFAccount.Positions
            If XPos.Contract.Symbol = xcomm.Symbol Then
                xcomm.PrevPos = XPos.PrevQuantity
                xcomm.PrevEntryPrice = XPos.PrevPrice
            End If
        Next
    End Sub

    Private Sub CBGroup_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CBGroup.SelectedIndexChanged
        Dim BaseCons As List(Of IBaseContract)

        CBBase.Items.Clear()
        CBContract.Items.Clear()
        If CBGroup.SelectedItem Is Nothing Then Exit Sub
        SyncLock GFXFace.APILock
            BaseCons = GFXFace.GetBaseContracts(CType(CBGroup.SelectedItem, ContractGroup).Name)
        End SyncLock
        For Each XBaseCon As IBaseContract In BaseCons
            CBBase.Items.Add(XBaseCon)
        Next
    End Sub

    Private Sub CBBase_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CBBase.SelectedIndexChanged
        CBContract.Items.Clear()
        If CBBase.SelectedItem Is Nothing Then Exit Sub
        ' Held through the assignment, so the results cannot arrive before the request ID is kept.
        SyncLock GFXFace.APILock
            LookUpReqID = GFXFace.LookUpContracts(CType(CBBase.SelectedItem, IBaseContract))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Opens the Trade Summary of the chosen contract, one per contract. The first time a contract
    ''' is opened its Commodity is made, with the account's carried-in position in it and a 1-minute
    ''' bar subscription from the start of the day.
    ''' </summary>
    Private Sub BtnOpen_Click(sender As Object, e As EventArgs) Handles BtnOpen.Click
        Dim XContract As IContract
        Dim xcomm As Commodity

        If CBContract.SelectedItem Is Nothing Or GFAccount Is Nothing Then Exit Sub
        XContract = CType(CBContract.SelectedItem, IContract)

        If Comms.CommodityList.Contains(XContract.Symbol) Then
            xcomm = CType(Comms.CommodityList(XContract.Symbol), Commodity)
        Else
            xcomm = New Commodity
            xcomm.Symbol = XContract.Symbol
            xcomm.GFContract = XContract
            SetPrevPos(xcomm)
            xcomm.MinHist = New LAHist.LAHist(xcomm.Symbol, 1, XContract.TickSize)
            xcomm.SecHist = New SecondHistory.SecondHistory(xcomm.Symbol, 1, XContract.TickSize)
            xcomm.Trades = New TradeClass.TradeList
            Comms.Add(xcomm)
            Logger.logger("Market added: " + xcomm.Symbol + ", previous position " + CStr(xcomm.PrevPos))
            SyncLock GFXFace.APILock
                GFXFace.SubscribeHist(xcomm, 1, Today)
            End SyncLock
        End If

        If Not xcomm.TSAlive Then
            Dim TS As New TradeSumm
            TS.Sym = xcomm.Symbol
            TS.MN = Me
            TS.Show()
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Shutdwnprog Then
            Timer1.Enabled = False
            Logger.logger("Program shutting down on request")
            RaiseEvent TSShutdown()
            RaiseEvent ShutDown()
            ' Closes every form left, SignIn included, which saves its parameters as it closes.
            Application.Exit()
        Else
            RaiseEvent TimerPop()
        End If
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Timer1.Enabled = False
        RaiseEvent TSShutdown()
        GFXFace.Dispose()
    End Sub
End Class
