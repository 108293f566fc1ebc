' Builds and manages a rectangular grid of WinForms controls, all of one kind per grid: labels,
' text boxes, check boxes, numeric up-downs or buttons. The grid can sit on a group box, panel,
' form or tab page. A constructor records the parent and sizes the backing arrays. Create then
' builds each cell control at its pixel position and wires its events, and CreateHeader can add a
' row of header labels above it. Cell data (texts, colours, images, flags, values) lives in arrays
' that may hold more rows and columns than the visible grid; VertOff and HorOff choose which data
' row and column the top-left cell shows, and the scroll methods adjust them before calling
' Display. Each cell's Name encodes its grid row and column, which the handlers parse back to
' raise events carrying both grid and data coordinates.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class LAGrid

#Region "local data and Declarations"
    ''' <summary>
    ''' Picks the one kind of control every cell of a grid is built from; RestOfInit, Create,
    ''' Enabled, GridLocation and the handlers all branch on it. Label, TextBox and Button grids use
    ''' Txts with its colour and image arrays, CheckBox grids use TFs, and UpDown grids use Vals
    ''' with Colrs and TxtColrs.
    ''' </summary>
    Public Enum GridType As Integer
        Label = 1
        TextBox = 2
        CheckBox = 3
        UpDown = 4
        Button = 5
    End Enum
    ''' <summary>
    ''' Codes stored in Container by the four constructors; Create and CreateHeader compare against
    ''' them to choose which of GB, Pan, Frm or Tb becomes each control's Parent. Container starts
    ''' at 0, which matches none of them.
    ''' </summary>
    Private Const C_GB As Short = 1
    Private Const C_Panel As Short = 2
    Private Const C_Form As Short = 3
    Private Const C_Tab As Short = 4
    ''' <summary>
    ''' Fixed by RestOfInit for the life of the grid; only the control array of this kind is ever
    ''' allocated, so the other four control arrays stay Nothing.
    ''' </summary>
    Dim GrdTyp As GridType
    Dim Container As Short = 0
    Dim GridLoc As Point
    Dim HdrLoc As Point
    ''' <summary>
    ''' HighRow and HighCol are counts of visible cells, not upper bounds; loops run 0 To HighRow -
    ''' 1 and 0 To HighCol - 1.
    ''' </summary>
    Dim HighRow As Integer
    Dim HighCol As Integer
    ''' <summary>
    ''' HdrHght sizes the header labels and Height sizes every cell; both start at 24 in RestOfInit
    ''' and are read when Create, CreateHeader and GridLocation lay out controls.
    ''' </summary>
    Dim HdrHght As Integer
    Dim Height As Integer
    ''' <summary>
    ''' Width in pixels of each visible column, 70 by default; it is indexed by grid column, so it
    ''' does not shift with HorOff.
    ''' </summary>
    Dim Widths() As Integer
    ''' <summary>
    ''' Data store for Label, TextBox and Button grids, indexed by data row and data column; it may
    ''' be taller and wider than the visible grid, with HighTxt and HighTxtCols giving the counts in
    ''' use.
    ''' </summary>
    Dim Txts(,) As String
    ''' <summary>
    ''' Scratch copies filled by GrowTexts and GrowVals so existing data survives while the main
    ''' arrays are redimensioned.
    ''' </summary>
    Dim HoldTxts(,) As String
    ''' <summary>
    ''' Per-cell background colour; an entry whose ToArgb is 0, as from Color.FromArgb(0), means the
    ''' cell has no colour of its own, and UnHighLightRow then falls back to BackColr or the
    ''' alternate-row grey.
    ''' </summary>
    Dim Colrs(,) As Color
    Dim HoldColrs(,) As Color
    Dim BackColr As Color = Color.White
    Dim TxtColrs(,) As Color
    Dim HoldTxtColrs(,) As Color
    ''' <summary>
    ''' Checked states for a CheckBox grid, indexed by data row and grid column; HighTF counts the
    ''' rows in use.
    ''' </summary>
    Dim TFs(,) As Boolean
    Dim HoldTFs(,) As Boolean
    ''' <summary>
    ''' Values for an UpDown grid, indexed by data row and grid column; HighVal counts the rows in
    ''' use.
    ''' </summary>
    Dim Vals(,) As Integer
    Dim HoldVals(,) As Integer
    Dim Img(,) As Image
    Dim HoldImg(,) As Image     ' used to Save Img() When enlarging Img(map)
    Public filename As String
    Public filename2 As String

    ''' <summary>
    ''' Counts of data rows and columns held in Txts; these can exceed HighRow and HighCol, and that
    ''' surplus is what the scroll methods move through.
    ''' </summary>
    Dim HighTxt As Integer
    Dim HighTxtCols As Integer
    Dim HighTF As Integer   'highest row
    Dim HighVal As Integer
    ''' <summary>
    ''' align is given to label and button text and txtalign to text boxes; Create applies both to
    ''' each cell as it builds it.
    ''' </summary>
    Dim align As Drawing.ContentAlignment = ContentAlignment.MiddleCenter
    Dim txtalign As HorizontalAlignment = HorizontalAlignment.Center
    ''' <summary>
    ''' Only the one of these four that matches Container is ever assigned.
    ''' </summary>
    Dim GB As GroupBox
    Dim Pan As Panel
    Dim Frm As Form
    Dim Tb As TabPage
    ''' <summary>
    ''' One two-dimensional array per control kind, indexed by grid row and grid column; only the
    ''' one matching GrdTyp is allocated, and its entries stay Nothing until Create fills them.
    ''' </summary>
    Dim Lbls(,) As Label
    Dim TBs(,) As TextBox
    Dim CBs(,) As CheckBox
    Dim UDs(,) As NumericUpDown
    Dim Btns(,) As Button
    Dim HdrLbls() As Label
    Dim HdrTxts() As String
    ''' <summary>
    ''' Data row and column shown in the top-left cell; handlers add them to a grid index to get the
    ''' data index they report, so VertOff 30 turns grid row 2 into text row 32.
    ''' </summary>
    Dim VertOff As Integer
    Dim HorOff As Integer
    ''' <summary>
    ''' AltCols, Bold and WngDng3 are read by Create while it builds cells; AltCols also guides
    ''' UnHighLightRow, which paints odd grid rows light grey.
    ''' </summary>
    Dim AltCols As Boolean = False
    Dim Bold As Boolean = False
    Dim WngDng3 As Boolean = False
    Dim TurnOnImg As Boolean = False
    Dim Enb As Boolean = True
    ''' <summary>
    ''' Limits and step that Create copies into each NumericUpDown it builds; RestOfInit sets them
    ''' to 0, 100, 1 and 0 decimal places.
    ''' </summary>
    Dim _UDMinimum As Decimal
    Dim _UDMaximum As Decimal
    Dim _UDIncrement As Decimal
    Dim _UDDecimalPlaces As Integer
    ''' <summary>
    ''' Font given to label, text box and button cells unless BoldFont or WingDings3 overrides it in
    ''' Create.
    ''' </summary>
    Dim GridFont As New Font("Microsoft Sans Serif", 8.25, FontStyle.Regular, GraphicsUnit.Point)

    ' Create events
    Public Event Click(ByVal GridRow As Integer, ByVal TextRow As Integer, ByVal GridColumn As Integer, ByVal TextColumn As Integer, ByVal LeftRight As Boolean)
    ''' <summary>
    ''' Like Click, HeaderClick reports the grid column and the data column (grid column plus
    ''' HorOffset); the flag is True for the left button and also when the click carried no mouse
    ''' data.
    ''' </summary>
    Public Event HeaderClick(ByVal GridColumn As Integer, ByVal TextColumn As Integer, ByVal LeftRight As Boolean)
    ''' <summary>
    ''' Raised from CheckBox_Toggle only when the box's new state differs from the stored TFs entry.
    ''' </summary>
    Public Event Toggle(ByVal GridRow As Integer, ByVal TextRow As Integer, ByVal Col As Integer, ByVal Checked As Boolean)
    ''' <summary>
    ''' Value is the NumericUpDown's Decimal value converted to Integer, so with DecimalPlaces above
    ''' 0 the fraction does not reach the handler.
    ''' </summary>
    Public Event UDChanged(ByVal GridRow As Integer, ByVal TextRow As Integer, ByVal Col As Integer, ByVal Value As Integer)
    ''' <summary>
    ''' Raised when focus leaves a text box, carrying that box's current text; Txts is not written
    ''' by the handler that raises it.
    ''' </summary>
    Public Event TBoxLeave(ByVal GridRow As Integer, ByVal TextRow As Integer, ByVal Col As Integer, ByVal Text As String)
    ''' <summary>
    ''' Source and target cells of a mouse drag across a Label grid, each in grid and data
    ''' coordinates; raised only when the target cell differs from the source.
    ''' </summary>
    Public Event LblDrag(ByVal FromGridRow As Integer, ByVal FromTextRow As Integer, ByVal FromGridCol As Integer, ByVal FromTextCol As Integer, ByVal ToGridRow As Integer, ByVal ToTextRow As Integer, ByVal ToGridCol As Integer, ByVal ToTextCol As Integer)
    ''' <summary>
    ''' Raised as the pointer moves over a label or text box cell, in grid and data coordinates.
    ''' </summary>
    Public Event MouseMove(ByVal GridRow As Integer, ByVal TextRow As Integer, ByVal GridColumn As Integer, ByVal TextColumn As Integer)

#End Region

#Region "Public Properties and Init routines"
    ''' <summary>
    ''' Default property, so grid(c) reads or writes a column width. Create and CreateHeader size
    ''' and place controls from it. GridLocation uses it for positions only, so a width changed
    ''' after Create shifts later columns there but resizes no control.
    ''' </summary>
    Default Property ColWidths(ByVal Col As Integer) As Integer
        Get
            Return Widths(Col)
        End Get
        Set(ByVal Wid As Integer)
            Widths(Col) = Wid
        End Set
    End Property

    ''' <summary>
    ''' Create applies this to labels and buttons as it builds them; cells already built keep their
    ''' alignment.
    ''' </summary>
    Property LblAlignment() As Drawing.ContentAlignment
        Get
            Return align
        End Get
        Set(ByVal value As Drawing.ContentAlignment)
            align = value
        End Set
    End Property
    Property TxtAlignment() As HorizontalAlignment
        Get
            Return txtalign
        End Get
        Set(ByVal value As HorizontalAlignment)
            txtalign = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes data cells by data row and data column, with no bounds check here; grow the
    ''' store first through RowsofText or ColsofText.
    ''' </summary>
    Property Texts(ByVal Row As Integer, ByVal Col As Integer) As String
        Get
            Return Txts(Row, Col)
        End Get
        Set(ByVal Value As String)
            Txts(Row, Col) = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting a colour whose ToArgb is 0 marks the cell as having no colour of its own.
    ''' </summary>
    Property Colors(ByVal Row As Integer, ByVal Col As Integer) As Color
        Get
            Return Colrs(Row, Col)
        End Get
        Set(ByVal Colr As Color)
            Colrs(Row, Col) = Colr
        End Set
    End Property
    ''' <summary>
    ''' Used by Create as the cell background and by UnHighLightRow for cells without a colour of
    ''' their own.
    ''' </summary>
    Property BackColor() As Color
        Get
            Return BackColr
        End Get
        Set(ByVal Colr As Color)
            BackColr = Colr
        End Set
    End Property
    Property TextColors(ByVal Row As Integer, ByVal Col As Integer) As Color
        Get
            Return TxtColrs(Row, Col)
        End Get
        Set(ByVal Colr As Color)
            TxtColrs(Row, Col) = Colr
        End Set
    End Property
    ''' <summary>
    ''' Shares the row and column bounds of Texts; rows added by GrowTexts start as Nothing.
    ''' </summary>
    Property Imgs(ByVal Row As Integer, ByVal Col As Integer) As Image
        Get
            Return Img(Row, Col)
        End Get
        Set(ByVal Imge As Image)
            Img(Row, Col) = Imge
        End Set
    End Property


    ''' <summary>
    ''' Indexed by data row; RestOfInit allocates TFs only when GrdTyp is CheckBox.
    ''' </summary>
    Property TrueFalses(ByVal Row As Integer, ByVal Col As Integer) As Boolean
        Get
            Return TFs(Row, Col)
        End Get
        Set(ByVal value As Boolean)
            TFs(Row, Col) = value
        End Set
    End Property
    ''' <summary>
    ''' Indexed by data row; RestOfInit allocates Vals only when GrdTyp is UpDown.
    ''' </summary>
    Property UDValues(ByVal Row As Integer, ByVal Col As Integer) As Integer
        Get
            Return Vals(Row, Col)
        End Get
        Set(ByVal value As Integer)
            Vals(Row, Col) = value
        End Set
    End Property
    Public Property UDMaximum() As Decimal
        Get
            Return _UDMaximum
        End Get
        Set(ByVal value As Decimal)
            _UDMaximum = value
        End Set
    End Property
    Public Property UDMinimum() As Decimal
        Get
            Return _UDMinimum
        End Get
        Set(ByVal value As Decimal)
            _UDMinimum = value
        End Set
    End Property
    Public Property UDIncrement() As Decimal
        Get
            Return _UDIncrement
        End Get
        Set(ByVal value As Decimal)
            _UDIncrement = value
        End Set
    End Property
    Public Property UDDecimalPlaces() As Integer
        Get
            Return _UDDecimalPlaces
        End Get
        Set(ByVal value As Integer)
            _UDDecimalPlaces = value
        End Set
    End Property

    ''' <summary>
    ''' Text for each header column; DisplayHeaders copies these into the header labels, which must
    ''' already exist from CreateHeader.
    ''' </summary>
    Property HeaderTexts(ByVal Col As Integer) As String
        Get
            Return HdrTxts(Col)
        End Get
        Set(ByVal value As String)
            HdrTxts(Col) = value
        End Set
    End Property
    ''' <summary>
    ''' Plain setter; changing an offset has no visible effect until something calls Display, as the
    ''' scroll methods and DisplayFromTop do.
    ''' </summary>
    Property VertOffset() As Integer
        Get
            Return VertOff
        End Get
        Set(ByVal value As Integer)
            VertOff = value
        End Set
    End Property
    Property HorOffset() As Integer
        Get
            Return HorOff
        End Get
        Set(ByVal value As Integer)
            HorOff = value
        End Set
    End Property
    Property AlternateColors() As Boolean
        Get
            Return AltCols
        End Get
        Set(ByVal value As Boolean)
            AltCols = value
        End Set
    End Property
    Public Property TurnOnImgs() As Boolean
        Get
            Return TurnOnImg
        End Get
        Set(ByVal value As Boolean)
            TurnOnImg = value
        End Set
    End Property
    ''' <summary>
    ''' A new font affects only cells that Create builds afterwards.
    ''' </summary>
    Public Property Font() As Font
        Get
            Return GridFont
        End Get
        Set(ByVal value As Font)
            GridFont = value
        End Set
    End Property
    Public Property BoldFont() As Boolean
        Get
            Return Bold
        End Get
        Set(ByVal value As Boolean)
            Bold = value
        End Set
    End Property

    ''' <summary>
    ''' When set, Create gives label, text box and button cells a 12.25-point bold Wingdings 3 font,
    ''' which takes precedence over BoldFont because it is assigned last.
    ''' </summary>
    Public Property WingDings3() As Boolean
        Get
            Return WngDng3
        End Get
        Set(ByVal value As Boolean)
            WngDng3 = value
        End Set
    End Property

    ''' <summary>
    ''' Pushes the flag to every cell of the current type by walking the control array. This needs
    ''' Create to have run; otherwise the first Nothing entry throws.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Return Enb
        End Get
        Set(ByVal value As Boolean)
            Dim r As Integer
            Dim c As Integer
            Enb = value
            If GrdTyp = GridType.CheckBox Then
                For r = 0 To HighRow - 1
                    For c = 0 To HighCol - 1
                        CBs(r, c).Enabled = Enb
                    Next
                Next
            ElseIf GrdTyp = GridType.Label Then
                For r = 0 To HighRow - 1
                    For c = 0 To HighCol - 1
                        Lbls(r, c).Enabled = Enb
                    Next
                Next
            ElseIf GrdTyp = GridType.TextBox Then
                For r = 0 To HighRow - 1
                    For c = 0 To HighCol - 1
                        TBs(r, c).Enabled = Enb
                    Next
                Next
            ElseIf GrdTyp = GridType.UpDown Then
                For r = 0 To HighRow - 1
                    For c = 0 To HighCol - 1
                        UDs(r, c).Enabled = Enb
                    Next
                Next
            ElseIf GrdTyp = GridType.Button Then
                For r = 0 To HighRow - 1
                    For c = 0 To HighCol - 1
                        Btns(r, c).Enabled = Enb
                    Next
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' Grows the text store only when the new count exceeds the visible row count HighRow. The
    ''' store never shrinks through this property, and a value at or below HighRow is ignored even
    ''' if it differs from HighTxt.
    ''' </summary>
    Property RowsofText() As Integer
        Get
            Return HighTxt
        End Get
        Set(ByVal value As Integer)
            If value > HighRow Then
                HighTxt = value
                ' GrowTexts sizes from HighTxt rather than its argument, which is why HighTxt is
                ' set first.
                GrowTexts(HighTxt)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Changes the number of data columns kept in Texts, Colors, TextColors and Imgs.
    ''' </summary>
    Property ColsofText() As Integer
        Get
            Return HighTxtCols
        End Get
        Set(ByVal value As Integer)
            If Not (value = HighTxtCols) Then
                HighTxtCols = value
                ' ReDim Preserve may change only the last dimension, so the row bound must stay
                ' HighTxt; existing cells keep their values, and a smaller count drops the
                ' trailing columns.
                ReDim Preserve Txts(HighTxt, HighTxtCols), _
                               Colrs(HighTxt, HighTxtCols), _
                               TxtColrs(HighTxt, HighTxtCols), _
                               Img(HighTxt, HighTxtCols)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same rule as RowsofText: only a count above HighRow is taken.
    ''' </summary>
    Property RowsofTF() As Integer
        Get
            Return HighTF
        End Get
        Set(ByVal value As Integer)
            If value > HighRow Then
                HighTF = value
                ' GrowTFs sizes from HighTF, not from its argument, so the value passed here has
                ' no effect on the new size.
                GrowTFs(HighTxt)
            End If
        End Set
    End Property
    Property RowsofVals() As Integer
        Get
            Return HighVal
        End Get
        Set(ByVal value As Integer)
            If value > HighRow Then
                HighVal = value
                ' GrowVals likewise sizes from HighVal and does not read its argument.
                GrowVals(HighTxt)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read when controls are created or moved; changing it does not resize existing controls.
    ''' </summary>
    Property CellHeight() As Integer
        Get
            Return Height
        End Get
        Set(ByVal value As Integer)
            Height = value
        End Set
    End Property
    Property HdrHeight() As Integer
        Get
            Return HdrHght
        End Get
        Set(ByVal value As Integer)
            HdrHght = value
        End Set
    End Property

    ''' <summary>
    ''' Moves every existing cell to a layout anchored at the new point, with the same spacing as
    ''' Create: each column and row advances by its width or height minus 1, so neighbouring borders
    ''' share a pixel.
    ''' </summary>
    Property GridLocation() As Point
        Get
            Return GridLoc
        End Get
        Set(ByVal loc As Point)
            Dim r As Integer
            Dim c As Integer
            Dim x As Integer
            Dim y As Integer
            GridLoc = loc
            y = GridLoc.Y
            For r = 0 To HighRow - 1
                x = GridLoc.X
                For c = 0 To HighCol - 1
                    If GrdTyp = GridType.Label Then
                        Lbls(r, c).Location = New Point(x, y)
                    ElseIf GrdTyp = GridType.TextBox Then
                        TBs(r, c).Location = New Point(x, y)
                    ElseIf GrdTyp = GridType.CheckBox Then
                        ' Check boxes are 13 by 13 and centred in their cell; with width 70 and
                        ' height 24 the box sits 28 pixels right of and 5 pixels below the cell
                        ' corner.
                        CBs(r, c).Location = New Point((x + (Widths(c) / 2) - 7), y + (Height / 2) - 7)
                    ElseIf GrdTyp = GridType.UpDown Then
                        UDs(r, c).Location = New Point(x, y)
                    ElseIf GrdTyp = GridType.Button Then
                        Btns(r, c).Location = New Point(x, y)
                    End If
                    ' With GridLoc.X at 10 and widths of 70, columns start at 10, 79 and 148.
                    x = x + Widths(c) - 1
                Next c
                y = y + Height - 1
            Next r

        End Set
    End Property
    ''' <summary>
    ''' Setting a different row count disposes the current controls and leaves an empty control
    ''' array, so Create must be called again before cells appear.
    ''' </summary>
    Public Property GridRows() As Integer
        Get
            Return HighRow
        End Get
        Set(ByVal value As Integer)
            ReSizeGrid(value)
        End Set
    End Property
#End Region

#Region "Inits()"
    ''' <summary>
    ''' Four constructors, one per container kind; each records the parent and its code in
    ''' Container, then hands off to RestOfInit. No control is built until Create is called.
    ''' </summary>
    Public Sub New(ByVal GroupBox As GroupBox, ByVal Type As GridType, ByVal Rows As Integer, ByVal Cols As Integer)

        Container = C_GB
        GB = GroupBox
        RestOfInit(Type, Rows, Cols)
    End Sub
    Public Sub New(ByVal Panel As Panel, ByVal Type As GridType, ByVal Rows As Integer, ByVal Cols As Integer)

        Container = C_Panel
        Pan = Panel
        RestOfInit(Type, Rows, Cols)
    End Sub
    Public Sub New(ByVal Form As Form, ByVal Type As GridType, ByVal Rows As Integer, ByVal Cols As Integer)

        Container = C_Form
        Frm = Form
        RestOfInit(Type, Rows, Cols)
    End Sub
    Public Sub New(ByVal Tab As TabPage, ByVal Type As GridType, ByVal Rows As Integer, ByVal Cols As Integer)

        Container = C_Tab
        Tb = Tab
        RestOfInit(Type, Rows, Cols)
    End Sub
#End Region

#Region "General Subs"
    ''' <summary>
    ''' Disposes every cell and header control through TearDownGrid.
    ''' </summary>
    Public Sub Dispose()
        TearDownGrid()
        Dim i As Integer
        i = 2
    End Sub
    ''' <summary>
    ''' Shared tail of the constructors. It records the type and visible size, sets default heights,
    ''' widths and up-down limits, and allocates only the data and control arrays the grid type
    ''' uses. The drag source starts at -1, so a mouse-up with no recorded press is ignored.
    ''' </summary>
    Private Sub RestOfInit(ByVal Type As GridType, ByVal Rows As Integer, ByVal Cols As Integer)
        Dim c As Integer
        GrdTyp = Type
        HighRow = Rows
        HighCol = Cols
        Height = 24
        HdrHght = 24
        align = ContentAlignment.MiddleCenter
        ' ReDim X(n) creates indices 0 to n, so every array here has one spare trailing column
        ' (and row); the loops use only 0 to Cols - 1.
        ReDim Widths(Cols)
        For c = 0 To Cols - 1
            Widths(c) = 70
        Next
        ' Button grids share the text, colour and image arrays with Label and TextBox grids;
        ' UpDown grids get the colour arrays too, but no images.
        If GrdTyp = GridType.Label Or GrdTyp = GridType.TextBox Or GrdTyp = GridType.Button Then
            ReDim Txts(Rows, Cols), Colrs(Rows, Cols), TxtColrs(Rows, Cols), Img(Rows, Cols)
            HighTxt = Rows
            HighTxtCols = Cols
        ElseIf GrdTyp = GridType.CheckBox Then
            ReDim TFs(Rows, Cols)
            HighTF = Rows
        ElseIf GrdTyp = GridType.UpDown Then
            ReDim Vals(Rows, Cols), Colrs(Rows, Cols), TxtColrs(Rows, Cols)
            HighVal = Rows
        End If
        If GrdTyp = GridType.Label Then
            ReDim Lbls(Rows, Cols)
        ElseIf GrdTyp = GridType.TextBox Then
            ReDim TBs(Rows, Cols)
        ElseIf GrdTyp = GridType.CheckBox Then
            ReDim CBs(Rows, Cols)
        ElseIf GrdTyp = GridType.UpDown Then
            ReDim UDs(Rows, Cols)
        ElseIf GrdTyp = GridType.Button Then
            ReDim Btns(Rows, Cols)
        End If
        ReDim HdrLbls(Cols)
        ReDim HdrTxts(Cols)
        DragFromGridCol = -1
        DragFromGridRow = -1
        DragFromTextCol = -1
        DragFromTextRow = -1
        UDMinimum = 0
        UDMaximum = 100
        UDIncrement = 1
        UDDecimalPlaces = 0
    End Sub
    ''' <summary>
    ''' Disposes the controls of the current grid type, then the header labels. It checks each array
    ''' against Nothing before indexing it and skips Nothing entries, so it also runs before Create
    ''' or after a partial build.
    ''' </summary>
    Private Sub TearDownGrid()
        Dim r As Integer
        Dim c As Integer
        If GrdTyp = GridType.Label AndAlso Lbls IsNot Nothing Then
            For r = 0 To HighRow - 1
                For c = 0 To HighCol - 1
                    If Not Lbls(r, c) Is Nothing Then
                        Lbls(r, c).Dispose()
                    End If
                Next
            Next
            Lbls = Nothing
        End If
        If GrdTyp = GridType.TextBox AndAlso TBs IsNot Nothing Then
            For r = 0 To HighRow - 1
                For c = 0 To HighCol - 1
                    If Not TBs(r, c) Is Nothing Then
                        TBs(r, c).Dispose()

                    End If
                Next
            Next
            TBs = Nothing
        End If

        If GrdTyp = GridType.CheckBox AndAlso CBs IsNot Nothing Then
            For r = 0 To HighRow - 1
                For c = 0 To HighCol - 1
                    If Not CBs(r, c) Is Nothing Then
                        CBs(r, c).Dispose()
                    End If

                Next
            Next
            CBs = Nothing
        End If
        If GrdTyp = GridType.UpDown AndAlso UDs IsNot Nothing Then
            For r = 0 To HighRow - 1
                For c = 0 To HighCol - 1
                    If Not UDs(r, c) Is Nothing Then
                        UDs(r, c).Dispose()

                    End If
                Next
            Next
            UDs = Nothing
        End If
        If GrdTyp = GridType.Button AndAlso Btns IsNot Nothing Then
            For r = 0 To HighRow - 1
                For c = 0 To HighCol - 1
                    If Not Btns(r, c) Is Nothing Then
                        Btns(r, c).Dispose()
                    End If
                Next
            Next
            Btns = Nothing
        End If

        ' HdrLbls is checked inside the loop; the header array itself is kept after its labels are
        ' disposed.
        For c = 0 To HighCol - 1
            If HdrLbls IsNot Nothing Then
                If Not HdrLbls(c) Is Nothing Then
                    HdrLbls(c).Dispose()
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the control array for a new visible row count. The old controls are disposed and
    ''' the new array is left empty. The data store is grown when the grid now shows more rows than
    ''' it holds, and is never shrunk here, so the data survives a resize.
    ''' </summary>
    Private Sub ReSizeGrid(ByVal Rows As Integer)
        Dim r As Integer
        Dim c As Integer
        Dim OldHigh As Integer
        If Not (Rows = HighRow) Then
            ' The old count bounds the disposal loop, since the control array still has its old
            ' shape at that point.
            OldHigh = HighRow   ' this is old High row
            HighRow = Rows
            If GrdTyp = GridType.Label Then
                For r = 0 To OldHigh - 1
                    For c = 0 To HighCol - 1
                        ' Each entry is checked first, so a grid resized before Create disposes
                        ' nothing.
                        If Lbls IsNot Nothing AndAlso Lbls(r, c) IsNot Nothing Then Lbls(r, c).Dispose()
                    Next
                Next
                Lbls = Nothing
                ReDim Lbls(Rows, HighCol)
                ' With 25 text rows in a 20-row grid, resizing to 30 rows raises HighTxt to 30 and
                ' grows Txts, while resizing to 10 leaves HighTxt at 25.
                If HighTxt < HighRow Then
                    HighTxt = HighRow
                    GrowTexts(HighTxt)
                End If

            ElseIf GrdTyp = GridType.TextBox Then
                For r = 0 To OldHigh - 1
                    For c = 0 To HighCol - 1
                        If TBs IsNot Nothing AndAlso TBs(r, c) IsNot Nothing Then TBs(r, c).Dispose()
                    Next
                Next
                TBs = Nothing
                ReDim TBs(Rows, HighCol)
                If HighTxt < HighRow Then
                    HighTxt = HighRow
                    GrowTexts(HighTxt)
                End If

            ElseIf GrdTyp = GridType.CheckBox Then
                For r = 0 To OldHigh - 1
                    For c = 0 To HighCol - 1
                        If CBs IsNot Nothing AndAlso CBs(r, c) IsNot Nothing Then CBs(r, c).Dispose()
                    Next
                Next
                CBs = Nothing
                ReDim CBs(Rows, HighCol)
                If HighTF < HighRow Then
                    HighTF = HighRow
                    GrowTFs(HighTF)
                End If

            ElseIf GrdTyp = GridType.UpDown Then
                For r = 0 To OldHigh - 1
                    For c = 0 To HighCol - 1
                        If UDs IsNot Nothing AndAlso UDs(r, c) IsNot Nothing Then UDs(r, c).Dispose()
                    Next
                Next
                UDs = Nothing
                ReDim UDs(Rows, HighCol)
                If HighVal < HighRow Then
                    HighVal = HighRow
                    GrowVals(HighVal)
                End If

            ElseIf GrdTyp = GridType.Button Then
                For r = 0 To OldHigh - 1
                    For c = 0 To HighCol - 1
                        If Btns IsNot Nothing AndAlso Btns(r, c) IsNot Nothing Then Btns(r, c).Dispose()
                    Next
                Next
                Btns = Nothing
                ReDim Btns(Rows, HighCol)
                If HighTxt < HighRow Then
                    HighTxt = HighRow
                    GrowTexts(HighTxt)
                End If
            End If
        End If
    End Sub

#End Region

#Region "Create()"
    ''' <summary>
    ''' Builds the controls row by row from Loc. Each control is parented to the stored container,
    ''' given colours, font and alignment, named with its grid row and column, and wired to its
    ''' handlers. The matching data cells for the visible rows are reset along the way.
    ''' </summary>
    Public Sub Create(ByVal Loc As Point)
        Dim F As New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold, GraphicsUnit.Point)    'if BoldFont is true then 
        Dim r As Integer
        Dim c As Integer
        Dim x As Integer
        Dim y As Integer
        ' Made once and shared by every cell that uses it, rather than one font per cell.
        Dim WingDings As New Font("Wingdings 3", 12.25, FontStyle.Bold, GraphicsUnit.Point)
        GridLoc = Loc
        y = GridLoc.Y
        For r = 0 To HighRow - 1
            x = GridLoc.X
            For c = 0 To HighCol - 1
                If GrdTyp = GridType.Label Then
                    '----------------------------------------------------
                    '   Create Labels()
                    '----------------------------------------------------
                    Lbls(r, c) = New Label
                    If Container = C_GB Then
                        Lbls(r, c).Parent = GB
                    ElseIf Container = C_Panel Then
                        Lbls(r, c).Parent = Pan
                    ElseIf Container = C_Form Then
                        Lbls(r, c).Parent = Frm
                    ElseIf Container = C_Tab Then
                        Lbls(r, c).Parent = Tb
                    End If
                    ' With AlternateColors, even grid rows take BackColr and odd rows light grey,
                    ' the same rule UnHighLightRow uses.
                    If AltCols Then
                        If r Mod 2 = 0 Then
                            Lbls(r, c).BackColor = BackColr
                        Else
                            Lbls(r, c).BackColor = Color.LightGray
                        End If
                    Else
                        Lbls(r, c).BackColor = BackColr
                    End If
                    Lbls(r, c).ForeColor = Color.Black
                    Lbls(r, c).TextAlign = align
                    Lbls(r, c).Location = New Point(x, y)
                    Lbls(r, c).Size = New Size(Widths(c), Height)
                    Lbls(r, c).BorderStyle = BorderStyle.FixedSingle

                    Lbls(r, c).AutoSize = False

                    ' The name fixes the row digits at positions 3 to 5 and the column digits at 7
                    ' to 9, so row 4, column 12 gives "LB-004-012". The handlers read them back
                    ' with Substring, which holds only while indices stay below 1000.
                    Lbls(r, c).Name = "LB-" & r.ToString("D3") & "-" & c.ToString("D3")
                    Lbls(r, c).Font = GridFont
                    If Bold Then
                        Lbls(r, c).Font = F
                    End If
                    If WngDng3 Then
                        Lbls(r, c).Font = WingDings
                    End If
                    Txts(r, c) = ""
                    Img(r, c) = Nothing
                    ' ARGB 0 is the no-own-colour marker that UnHighLightRow tests for.
                    Colrs(r, c) = Color.FromArgb(0)
                    TxtColrs(r, c) = Color.Black
                    ' Labels get click, press, release and move handlers; press and release
                    ' together let the user drag one cell onto another.
                    AddHandler Lbls(r, c).Click, AddressOf Lbl_Click
                    AddHandler Lbls(r, c).MouseDown, AddressOf Lbl_MouseDown
                    AddHandler Lbls(r, c).MouseUp, AddressOf Lbl_MouseUp
                    AddHandler Lbls(r, c).MouseMove, AddressOf CellMouseMove

                ElseIf GrdTyp = GridType.TextBox Then
                    '----------------------------------------------------
                    '   Create TextBoxes()
                    '-----------------------------------------------------
                    TBs(r, c) = New TextBox
                    If Container = C_GB Then
                        TBs(r, c).Parent = GB
                    ElseIf Container = C_Panel Then
                        TBs(r, c).Parent = Pan
                    ElseIf Container = C_Form Then
                        TBs(r, c).Parent = Frm
                    ElseIf Container = C_Tab Then
                        TBs(r, c).Parent = Tb
                    End If
                    If AltCols Then
                        If r Mod 2 = 0 Then
                            TBs(r, c).BackColor = BackColr
                        Else
                            TBs(r, c).BackColor = Color.LightGray
                        End If
                    Else
                        TBs(r, c).BackColor = BackColr
                    End If
                    TBs(r, c).ForeColor = Color.Black
                    TBs(r, c).TextAlign = txtalign
                    TBs(r, c).BorderStyle = BorderStyle.FixedSingle
                    TBs(r, c).Location = New Point(x, y)
                    TBs(r, c).Size = New Size(Widths(c), Height)
                    TBs(r, c).Name = "TB-" & r.ToString("D3") & "-" & c.ToString("D3")
                    TBs(r, c).Font = GridFont
                    If Bold Then
                        TBs(r, c).Font = F
                    End If
                    If WngDng3 Then
                        TBs(r, c).Font = WingDings
                    End If
                    TBs(r, c).Name = "TB-" & r.ToString("D3") & "-" & c.ToString("D3")
                    Txts(r, c) = ""
                    AddHandler TBs(r, c).Leave, AddressOf TextBox_Leave
                    AddHandler TBs(r, c).Click, AddressOf TextBox_Click
                    AddHandler TBs(r, c).MouseMove, AddressOf CellMouseMove


                ElseIf GrdTyp = GridType.CheckBox Then
                    '----------------------------------------------------
                    '   Create CheckBoxes
                    '-----------------------------------------------------
                    CBs(r, c) = New CheckBox
                    If Container = C_GB Then
                        CBs(r, c).Parent = GB
                    ElseIf Container = C_Panel Then
                        CBs(r, c).Parent = Pan
                    ElseIf Container = C_Form Then
                        CBs(r, c).Parent = Frm
                    ElseIf Container = C_Tab Then
                        CBs(r, c).Parent = Tb
                    End If
                    ' Create gives check boxes no font, alignment or text, only the CheckedChanged
                    ' handler.
                    CBs(r, c).Text = ""
                    CBs(r, c).BackColor = BackColr
                    CBs(r, c).ForeColor = Color.Black
                    CBs(r, c).Location = New Point((x + (Widths(c) / 2) - 7), y + (Height / 2) - 7)
                    CBs(r, c).Size = New Size(13, 13)
                    CBs(r, c).Name = "CB-" & r.ToString("D3") & "-" & c.ToString("D3")
                    TFs(r, c) = False
                    AddHandler CBs(r, c).CheckedChanged, AddressOf CheckBox_Toggle

                ElseIf GrdTyp = GridType.UpDown Then
                    '----------------------------------------------------
                    '   Create UpDown boxes
                    '-----------------------------------------------------
                    UDs(r, c) = New NumericUpDown
                    If Container = C_GB Then
                        UDs(r, c).Parent = GB
                    ElseIf Container = C_Panel Then
                        UDs(r, c).Parent = Pan
                    ElseIf Container = C_Form Then
                        UDs(r, c).Parent = Frm
                    ElseIf Container = C_Tab Then
                        UDs(r, c).Parent = Tb
                    End If
                    UDs(r, c).Text = "0"
                    UDs(r, c).BackColor = BackColr
                    UDs(r, c).ForeColor = Color.Black
                    ' Up-down boxes fill their cell, so they sit at the cell's corner as in GridLocation.
                    UDs(r, c).Location = New Point(x, y)
                    ' Two pixels taller than the cell, while the row step still uses Height - 1.
                    UDs(r, c).Size = New Size(Widths(c), Height + 2)
                    UDs(r, c).Name = "UD-" & r.ToString("D3") & "-" & c.ToString("D3")
                    Vals(r, c) = 0
                    ' Limits are taken from the UD properties at build time.
                    UDs(r, c).Maximum = _UDMaximum
                    UDs(r, c).Minimum = _UDMinimum
                    UDs(r, c).Increment = _UDIncrement
                    UDs(r, c).DecimalPlaces = _UDDecimalPlaces
                    Colrs(r, c) = Color.FromArgb(0)
                    TxtColrs(r, c) = Color.Black
                    AddHandler UDs(r, c).ValueChanged, AddressOf UpDown_ValueChanged
                ElseIf GrdTyp = GridType.Button Then
                    '----------------------------------------------------
                    '   Create Buttons
                    '-----------------------------------------------------
                    Btns(r, c) = New Button
                    If Container = C_GB Then
                        Btns(r, c).Parent = GB
                    ElseIf Container = C_Panel Then
                        Btns(r, c).Parent = Pan
                    ElseIf Container = C_Form Then
                        Btns(r, c).Parent = Frm
                    ElseIf Container = C_Tab Then
                        Btns(r, c).Parent = Tb
                    End If
                    ' Buttons ignore BackColor and AlternateColors and always start WhiteSmoke.
                    Btns(r, c).BackColor = Color.WhiteSmoke
                    Btns(r, c).ForeColor = Color.Black
                    Btns(r, c).TextAlign = align
                    Btns(r, c).Location = New Point(x, y)
                    Btns(r, c).Size = New Size(Widths(c), Height)

                    Btns(r, c).AutoSize = False

                    Btns(r, c).Name = "BT-" & r.ToString("D3") & "-" & c.ToString("D3")
                    Btns(r, c).Font = GridFont
                    If Bold Then
                        Btns(r, c).Font = F
                    End If
                    If WngDng3 Then
                        Btns(r, c).Font = WingDings
                    End If
                    Txts(r, c) = ""
                    Img(r, c) = Nothing
                    TxtColrs(r, c) = Color.Black
                    AddHandler Btns(r, c).Click, AddressOf Btn_Click
                End If
                ' Each cell overlaps its neighbour by one pixel, so the fixed borders of adjacent
                ' cells coincide.
                x = x + Widths(c) - 1
            Next c
            y = y + Height - 1
        Next r
        ' A font whose flag is off went to no cell (Wingdings wins over bold), so it is released.
        If Not Bold Or WngDng3 Then F.Dispose()
        If Not WngDng3 Then WingDings.Dispose()

    End Sub
#End Region

#Region "Create()"
    ''' <summary>
    ''' Builds one header label per visible column in a row at Loc, spaced like the cells, with a
    ''' transparent background and the given text colour. The header position is independent of the
    ''' grid's, and its text is filled in later by DisplayHeaders.
    ''' </summary>
    Public Sub CreateHeader(ByVal Loc As Point, ByVal ForeColor As Color)
        Dim x As Integer
        Dim c As Integer
        HdrLoc = Loc
        x = HdrLoc.X
        For c = 0 To HighCol - 1
            '----------------------------------------------------
            '   Create Header Labels()
            '----------------------------------------------------
            HdrLbls(c) = New Label
            If Container = C_GB Then
                HdrLbls(c).Parent = GB
            ElseIf Container = C_Panel Then
                HdrLbls(c).Parent = Pan
            ElseIf Container = C_Form Then
                HdrLbls(c).Parent = Frm
            ElseIf Container = C_Tab Then
                HdrLbls(c).Parent = Tb
            End If
            ' Transparent, so the parent's background shows behind the header text.
            HdrLbls(c).BackColor = Color.Transparent
            HdrLbls(c).ForeColor = ForeColor
            HdrLbls(c).TextAlign = ContentAlignment.MiddleCenter
            HdrLbls(c).Location = New Point(x, HdrLoc.Y)
            HdrLbls(c).Size = New Size(Widths(c), HdrHght)
            HdrLbls(c).AutoSize = False
            HdrLbls(c).Name = "HD-" & c.ToString("D3")
            AddHandler HdrLbls(c).Click, AddressOf Hdr_Click
            x = x + Widths(c) - 1
        Next c
    End Sub
#End Region

#Region "DisplayData"
    ''' <summary>
    ''' Resets the vertical offset so data row 0 is in the top grid row, then calls Display; the
    ''' horizontal offset is kept.
    ''' </summary>
    Public Sub DisplayFromTop()
        VertOff = 0
        Display()
    End Sub
    ''' <summary>
    ''' Copies HdrTxts into the header labels; CreateHeader must have run first, or the Nothing
    ''' entries throw.
    ''' </summary>
    Public Sub DisplayHeaders()
        Dim c As Integer
        For c = 0 To HighCol - 1
            HdrLbls(c).Text = HdrTxts(c)
        Next
    End Sub

#End Region

#Region "Scrolling, growing, highlighting, etc..."
    ''' <summary>
    ''' Moves the view up by ScrollRows data rows, clamping at 0; an offset of 3 scrolled up by 5
    ''' becomes 0. Then calls Display.
    ''' </summary>
    Public Sub ScrollUp(ByVal ScrollRows As Integer)
        Dim VertOffNew As Object
        VertOffNew = 0
        VertOffNew = VertOff
        VertOffNew = VertOffNew - ScrollRows
        If VertOffNew < 0 Then
            VertOffNew = 0
        End If
        VertOff = CInt(VertOffNew)
        Display()
    End Sub
    ''' <summary>
    ''' Moves the view down, stopping where the last data row reaches the bottom grid row, then
    ''' calls Display.
    ''' </summary>
    Public Sub ScrollDown(ByVal ScrollRows As Integer)
        Dim VertOffNew As Object
        Dim MaxRows As Integer
        VertOffNew = 0
        ' The limit uses the largest of the text, check and value row counts.
        MaxRows = System.Math.Max(HighTxt, HighTF)
        MaxRows = System.Math.Max(MaxRows, HighVal)
        VertOffNew = VertOff
        VertOffNew = VertOffNew + ScrollRows
        ' With 100 data rows in a 20-row grid, offsets go up to 80, so an offset of 75 scrolled
        ' down by 10 stops at 80.
        If VertOffNew > (MaxRows - HighRow) Then
            VertOffNew = (MaxRows - HighRow)
        End If
        VertOff = CInt(VertOffNew)
        Display()
    End Sub
    ''' <summary>
    ''' Same as ScrollUp, applied to columns through HorOff.
    ''' </summary>
    Public Sub ScrollLeft(ByVal ScrollCols As Integer)
        Dim HorOffNew As Object
        HorOffNew = 0
        HorOffNew = HorOff
        HorOffNew = HorOffNew - ScrollCols
        If HorOffNew < 0 Then
            HorOffNew = 0
        End If
        HorOff = CInt(HorOffNew)
        Display()
    End Sub
    ''' <summary>
    ''' Clamps at HighTxtCols - HighCol, the last offset at which the rightmost data column is still
    ''' in view; 12 text columns in a 5-column grid allow offsets up to 7.
    ''' </summary>
    Public Sub ScrollRight(ByVal ScrollCols As Integer)
        Dim HorOffNew As Object
        Dim MaxCols As Integer
        HorOffNew = 0
        MaxCols = HighTxtCols
        HorOffNew = HorOff
        HorOffNew = HorOffNew + ScrollCols
        If HorOffNew > (MaxCols - HighCol) Then
            HorOffNew = (MaxCols - HighCol)
        End If
        HorOff = CInt(HorOffNew)
        Display()
    End Sub
    ''' <summary>
    ''' Paints yellow the grid row that shows data row Row, for Label and TextBox grids only. Colrs
    ''' is not changed, so UnHighLightRow can restore the stored colours.
    ''' </summary>
    Public Sub HighLight(ByVal Row As Integer)
        Dim r As Integer
        Dim c As Integer
        If GrdTyp = GridType.Label Then
            For r = 0 To HighRow - 1
                For c = 0 To HighCol - 1
                    ' Row is a data index; with VertOff 30, Row 35 lands on grid row 5, and a row
                    ' scrolled out of view matches no grid row, so nothing changes.
                    If r = Row - VertOff Then
                        Lbls(r, c).BackColor = Color.Yellow

                    End If
                Next
            Next
        ElseIf GrdTyp = GridType.TextBox Then
            For r = 0 To HighRow - 1
                For c = 0 To HighCol - 1
                    If r = Row - VertOff Then
                        TBs(r, c).BackColor = Color.Yellow
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Restores the colours of the grid row that shows data row Row. A cell with its own colour in
    ''' Colrs gets that colour back. Other cells get BackColr or, with AlternateColors, light grey
    ''' on odd grid rows.
    ''' </summary>
    Public Sub UnHighLightRow(ByVal Row As Integer)
        Dim r As Integer
        Dim c As Integer
        If GrdTyp = GridType.Label Then
            For r = 0 To HighRow - 1
                If r = Row - VertOff Then
                    For c = 0 To HighCol - 1
                        ' Both offsets are added, so the colour comes from the data cell this grid
                        ' cell is currently showing.
                        If Colrs(r + VertOff, c + HorOff).ToArgb = 0 Then
                            If AltCols Then
                                If r Mod 2 = 0 Then
                                    Lbls(r, c).BackColor = BackColr
                                Else
                                    Lbls(r, c).BackColor = Color.LightGray
                                End If
                            Else
                                Lbls(r, c).BackColor = BackColr
                            End If
                        Else
                            Lbls(r, c).BackColor = Colrs(r + VertOff, c + HorOff)
                        End If
                    Next
                End If
            Next
        ElseIf GrdTyp = GridType.TextBox Then
            For r = 0 To HighRow - 1
                If r = Row - VertOff Then
                    For c = 0 To HighCol - 1
                        If Colrs(r + VertOff, c + HorOff).ToArgb = 0 Then
                            If AltCols Then
                                If r Mod 2 = 0 Then
                                    TBs(r, c).BackColor = BackColr
                                Else
                                    TBs(r, c).BackColor = Color.LightGray
                                End If
                            Else
                                TBs(r, c).BackColor = BackColr
                            End If
                        Else
                            TBs(r, c).BackColor = Colrs(r + VertOff, c + HorOff)
                        End If
                    Next
                End If
            Next
        End If

    End Sub
    Public Sub UnHighLightAll()
        Call Display()
    End Sub
    ''' <summary>
    ''' Reallocates the text store to HighTxt rows while keeping existing cells; the Rows argument
    ''' is not read. The old row count comes from the array's upper bound, and the old data is
    ''' copied to the Hold arrays. The main arrays are then recreated empty, the overlapping rows
    ''' copied back and any new rows blanked.
    ''' </summary>
    Private Sub GrowTexts(ByVal Rows As Integer)
        Dim r As Integer
        Dim c As Integer
        Dim ir As Integer
        Dim CurHigh As Integer
        Dim CurHighMax As Integer
        'Hold old data
        CurHigh = UBound(Txts, 1)
        ' Txts dimensioned (10, 5) gives CurHigh 10; growing HighTxt to 25 copies rows 0 to 9 back
        ' and blanks rows 10 to 24, whose Img entries stay Nothing.
        ReDim HoldTxts(CurHigh, HighTxtCols), HoldColrs(CurHigh, HighTxtCols), HoldTxtColrs(CurHigh, HighTxtCols), HoldImg(CurHigh, HighTxtCols)
        For r = 0 To CurHigh - 1
            For c = 0 To HighTxtCols - 1
                HoldTxts(r, c) = Txts(r, c)
                HoldColrs(r, c) = Colrs(r, c)
                HoldTxtColrs(r, c) = TxtColrs(r, c)
                HoldImg(r, c) = Img(r, c)
            Next
        Next

        'diminsion new arrays
        ReDim Txts(HighTxt, HighTxtCols), Colrs(HighTxt, HighTxtCols), TxtColrs(HighTxt, HighTxtCols)
        ' The copy-back is bounded by the smaller row count, so a smaller HighTxt would keep only
        ' its first HighTxt rows.
        CurHighMax = System.Math.Min(CurHigh, HighTxt)
        ReDim Img(HighTxt, HighTxtCols)

        'repload bigger array with old data
        For r = 0 To CurHighMax - 1
            For c = 0 To HighTxtCols - 1
                Txts(r, c) = HoldTxts(r, c)
                Colrs(r, c) = HoldColrs(r, c)
                TxtColrs(r, c) = HoldTxtColrs(r, c)
                Img(r, c) = HoldImg(r, c)
            Next
        Next
        ' Blank out new list elements
        If HighTxt > CurHigh Then
            ' New rows get empty text, the ARGB 0 no-colour marker and black text.
            For r = CurHigh To HighTxt - 1
                For c = 0 To HighTxtCols - 1
                    Txts(r, c) = ""
                    Colrs(r, c) = Color.FromArgb(0)
                    TxtColrs(r, c) = Color.Black
                Next
            Next
        End If
        ir = 1
    End Sub
    ''' <summary>
    ''' Same hold, recreate and copy-back sequence for the check-box store, sized from HighTF and
    ''' HighCol rather than the argument; new rows start unchecked.
    ''' </summary>
    Private Sub GrowTFs(ByVal Rows As Integer)
        Dim r As Integer
        Dim c As Integer
        Dim ir As Integer
        Dim CurHigh As Integer
        Dim CurHighMax As Integer
        'Hold old data
        CurHigh = UBound(TFs, 1)
        ReDim HoldTFs(CurHigh, HighCol)
        For r = 0 To CurHigh - 1
            For c = 0 To HighCol - 1
                HoldTFs(r, c) = TFs(r, c)
            Next
        Next

        'diminsion new array
        ReDim TFs(HighTF, HighCol)
        CurHighMax = System.Math.Min(CurHigh, HighTF)

        'repload bigger array with old data
        For r = 0 To CurHighMax - 1
            For c = 0 To HighCol - 1
                TFs(r, c) = HoldTFs(r, c)
            Next
        Next

        ' Blank out new list elements
        If HighTF > CurHigh Then
            For r = CurHigh To HighTF - 1
                For c = 0 To HighCol - 1
                    TFs(r, c) = False
                Next
            Next
        End If
        ir = 1
    End Sub
    ''' <summary>
    ''' Same sequence for the up-down store, carrying Vals together with Colrs and TxtColrs. Columns
    ''' are sized from HighCol, not HighTxtCols. New rows start at 0, with no colour of their own
    ''' and black text.
    ''' </summary>
    Private Sub GrowVals(ByVal Rows As Integer)
        Dim r As Integer
        Dim c As Integer
        Dim ir As Integer
        Dim CurHigh As Integer
        Dim CurHighMax As Integer
        'Hold old data
        CurHigh = UBound(Vals, 1)
        ' Reuses HoldColrs and HoldTxtColrs from the text path, which is possible because only one
        ' store grows per call.
        ReDim HoldVals(CurHigh, HighCol), HoldColrs(CurHigh, HighCol), HoldTxtColrs(CurHigh, HighCol)
        For r = 0 To CurHigh - 1
            For c = 0 To HighCol - 1
                HoldVals(r, c) = Vals(r, c)
                HoldColrs(r, c) = Colrs(r, c)
                HoldTxtColrs(r, c) = TxtColrs(r, c)
            Next
        Next

        'diminsion new arrays
        ReDim Vals(HighVal, HighCol), Colrs(HighVal, HighCol), TxtColrs(HighVal, HighCol)
        CurHighMax = System.Math.Min(CurHigh, HighVal)

        'repload bigger array with old data
        For r = 0 To CurHighMax - 1
            For c = 0 To HighCol - 1
                Vals(r, c) = HoldVals(r, c)
                Colrs(r, c) = HoldColrs(r, c)
                TxtColrs(r, c) = HoldTxtColrs(r, c)
            Next
        Next

        ' Blank out new list elements
        If HighVal > CurHigh Then
            For r = CurHigh To HighVal - 1
                For c = 0 To HighCol - 1
                    Vals(r, c) = 0
                    Colrs(r, c) = Color.FromArgb(0)
                    TxtColrs(r, c) = Color.Black
                Next
            Next
        End If
        ir = 1
    End Sub
#End Region

#Region "Events"
    '*****************************************************************

    '   Various Control Events

    '*****************************************************************

    '****************************************************************************
    ' user clicked on a Label
    Private Sub Lbl_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The cell's grid position is recovered from the sender's Name through late binding on
        ' sender, using the naming scheme from Create.
        Dim r As Integer
        Dim c As Integer
        Dim _Left As Boolean
        Dim R1 As Integer
        Dim C1 As Integer
        ' "LB-004-012" yields "004" and "012", which convert implicitly to 4 and 12.
        R1 = sender.name.substring(3, 3)
        C1 = sender.name.substring(7, 3)
        Try
            ' A click that carries no mouse data makes this conversion throw, and the Catch treats
            ' that as a left click.
            Dim arg As MouseEventArgs = e
            If arg.Button = MouseButtons.Left Then
                _Left = True
            Else
                _Left = False
            End If
        Catch ex As Exception
            _Left = True
        End Try
        ' Reports the grid cell and the data cell it shows; grid cell (2, 1) with VertOff 30 and
        ' HorOffset 4 gives text row 32 and text column 5.
        RaiseEvent Click(R1, R1 + VertOff, C1, C1 + HorOffset, _Left)
        r = 1

    End Sub

    '****************************************************************************
    ' user clicked on a Header Label
    Private Sub Hdr_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim c As Integer
        Dim _Left As Boolean
        Dim C1 As Integer
        ' Header names are "HD-" plus three digits, so the column sits at positions 3 to 5.
        C1 = sender.name.substring(3, 3)
        Try
            Dim arg As MouseEventArgs = e
            If arg.Button = MouseButtons.Left Then
                _Left = True
            Else
                _Left = False
            End If
        Catch ex As Exception
            _Left = True
        End Try
        RaiseEvent HeaderClick(C1, C1 + HorOffset, _Left)
    End Sub

    '****************************************************************************
    ' user leaves a TextBox
    Private Sub TextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim r As Integer
        Dim c As Integer
        Dim ir As Integer
        Dim R1 As Integer
        Dim C1 As Integer
        R1 = sender.name.substring(3, 3)
        C1 = sender.name.substring(7, 3)
        ' The row is reported both as a grid row and as a data row, but the column only as the
        ' grid column, without HorOff.
        RaiseEvent TBoxLeave(R1, R1 + VertOff, C1, sender.text)

        ir = 1
    End Sub
    '****************************************************************************
    ' user clicked on a TextBox cell
    Private Sub TextBox_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    '****************************************************************************
    ' user toggles a Checckbox
    Private Sub CheckBox_Toggle(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Compares the box with the stored TFs value for the data row it shows, and raises nothing
        ' when they already agree, so code that sets Checked to match TFs does not raise Toggle.
        ' TFs itself is not updated here.
        Dim RL As Integer
        Dim C1 As Integer
        Dim R1 As Integer
        R1 = sender.name.substring(3, 3)
        RL = R1 + VertOff
        C1 = sender.name.substring(7, 3)
        If CBs(R1, C1).Checked And TFs(RL, C1) = False Then
            RaiseEvent Toggle(R1, RL, C1, True)
        End If
        If Not CBs(R1, C1).Checked And TFs(RL, C1) = True Then
            RaiseEvent Toggle(R1, RL, C1, False)
        End If
    End Sub
    ''' <summary>
    ''' Raises UDChanged on every ValueChanged, including changes made from code, with the grid
    ''' column only.
    ''' </summary>
    Private Sub UpDown_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim RL As Integer
        Dim C1 As Integer
        Dim R1 As Integer
        R1 = sender.name.substring(3, 3)
        RL = R1 + VertOff
        C1 = sender.name.substring(7, 3)
        RaiseEvent UDChanged(R1, RL, C1, sender.value)
    End Sub
    ''' <summary>
    ''' Uses the same name parsing and left-button test as Lbl_Click and raises the same Click
    ''' event, so a handler cannot tell a button grid from a label grid by the event alone.
    ''' </summary>
    Private Sub Btn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim r As Integer
        Dim c As Integer
        Dim _Left As Boolean
        Dim R1 As Integer
        Dim C1 As Integer
        R1 = sender.name.substring(3, 3)
        C1 = sender.name.substring(7, 3)
        Try
            Dim arg As MouseEventArgs = e
            If arg.Button = MouseButtons.Left Then
                _Left = True
            Else
                _Left = False
            End If
        Catch ex As Exception
            _Left = True
        End Try
        RaiseEvent Click(R1, R1 + VertOff, C1, C1 + HorOffset, _Left)

        r = 1

    End Sub
#End Region

#Region "Other"
    ''' <summary>
    ''' Sets every visible cell of grid column Column to left alignment; check-box and up-down grids
    ''' are left as they are.
    ''' </summary>
    Public Sub LeftAlignCol(ByVal Column As Integer)
        Dim r As Integer
        For r = 0 To HighRow - 1
            If GrdTyp = GridType.Label Then
                Lbls(r, Column).TextAlign = Drawing.ContentAlignment.MiddleLeft
            ElseIf GrdTyp = GridType.TextBox Then
                TBs(r, Column).TextAlign = HorizontalAlignment.Left
            ElseIf GrdTyp = GridType.Button Then
                Btns(r, Column).TextAlign = Drawing.ContentAlignment.MiddleLeft
            End If

        Next
    End Sub

    ''' <summary>
    ''' Empties the data store back to the visible grid size and scrolls to the top-left. Text
    ''' arrays are recreated for Label and TextBox grids, TFs for CheckBox grids and Vals for UpDown
    ''' grids. No control is touched.
    ''' </summary>
    Public Sub Clear()
        Dim r As Integer
        Dim c As Integer
        ' The store is sized to HighRow by HighCol, dropping any extra data rows and columns, and
        ' the counts are reset to match.
        If GrdTyp = GridType.Label Or GrdTyp = GridType.TextBox Then
            ReDim Txts(HighRow, HighCol), Colrs(HighRow, HighCol), TxtColrs(HighRow, HighCol), Img(HighRow, HighCol)
            HighTxt = HighRow
            HighTxtCols = HighCol
        ElseIf GrdTyp = GridType.CheckBox Then
            ReDim TFs(HighRow, HighCol)
            HighTF = HighRow
        ElseIf GrdTyp = GridType.UpDown Then
            ReDim Vals(HighRow, HighCol)
            HighVal = HighRow
        End If
        ' Set through the properties, which do not call Display.
        VertOffset = 0
        HorOffset = 0
        For r = 0 To HighRow - 1
            For c = 0 To HighCol - 1
                If GrdTyp = GridType.Label Then
                    Txts(r, c) = ""
                    Colrs(r, c) = Color.FromArgb(0)
                    TxtColrs(r, c) = Color.Black

                ElseIf GrdTyp = GridType.TextBox Then
                    Txts(r, c) = ""
                    Colrs(r, c) = Color.FromArgb(0)
                    TxtColrs(r, c) = Color.Black

                ElseIf GrdTyp = GridType.CheckBox Then
                    TFs(r, c) = False

                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Sets the colour of every data column in data rows StartRow to EndRow, both inclusive;
    ''' nothing is redrawn here.
    ''' </summary>
    Public Sub PaintRows(ByVal StartRow As Integer, ByVal EndRow As Integer, ByVal RowColor As Color)
        Dim r As Integer
        Dim c As Integer
        For r = StartRow To EndRow
            For c = 0 To HighTxtCols - 1
                Colrs(r, c) = RowColor
            Next
        Next
    End Sub
    ''' <summary>
    ''' Resets the rows to ARGB 0, the no-own-colour marker.
    ''' </summary>
    Public Sub UnPaintRows(ByVal StartRow As Integer, ByVal EndRow As Integer)
        Dim r As Integer
        Dim c As Integer
        For r = StartRow To EndRow
            For c = 0 To HighTxtCols - 1
                Colrs(r, c) = Color.FromArgb(0)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same inclusive row range as PaintRows, applied to text colour.
    ''' </summary>
    Public Sub PaintTextRows(ByVal StartRow As Integer, ByVal EndRow As Integer, ByVal TextColor As Color)
        Dim r As Integer
        Dim c As Integer
        For r = StartRow To EndRow
            For c = 0 To HighTxtCols - 1
                TxtColrs(r, c) = TextColor
            Next
        Next
    End Sub
    Public Sub UnPaintTextRows(ByVal StartRow As Integer, ByVal EndRow As Integer)
        Dim r As Integer
        Dim c As Integer
        For r = StartRow To EndRow
            For c = 0 To HighTxtCols - 1
                TxtColrs(r, c) = Color.Black
            Next
        Next
    End Sub

    ''' <summary>
    ''' Colours data columns StartColumn to EndColumn, both inclusive, in every data row.
    ''' </summary>
    Public Sub PaintColumns(ByVal StartColumn As Integer, ByVal EndColumn As Integer, ByVal ColumnColor As Color)
        Dim r As Integer
        Dim c As Integer
        ' Runs to HighTxt inclusive, which covers the spare trailing row that ReDim allocates as
        ' well as the rows in use.
        For r = 0 To HighTxt
            For c = StartColumn To EndColumn
                Colrs(r, c) = ColumnColor
            Next
        Next
    End Sub

    Public Sub UnPaintColumns(ByVal StartColumn As Integer, ByVal EndColumn As Integer)
        Dim r As Integer
        Dim c As Integer
        For r = 0 To HighTxt
            For c = StartColumn To EndColumn
                Colrs(r, c) = Color.FromArgb(0)

            Next
        Next
    End Sub

    ''' <summary>
    ''' Hides every cell of Label, TextBox and CheckBox grids; up-down and button cells and the
    ''' header labels stay visible.
    ''' </summary>
    Public Sub Invisible()
        Dim r As Integer
        Dim c As Integer
        For r = 0 To HighRow - 1
            For c = 0 To HighCol - 1
                If GrdTyp = GridType.Label Then
                    Lbls(r, c).Visible = False
                ElseIf GrdTyp = GridType.TextBox Then
                    TBs(r, c).Visible = False
                ElseIf GrdTyp = GridType.CheckBox Then
                    CBs(r, c).Visible = False
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Mirror of LeftAlignCol with right alignment.
    ''' </summary>
    Public Sub RightAlignCol(ByVal Column As Integer)
        Dim r As Integer
        For r = 0 To HighRow - 1
            If GrdTyp = GridType.Label Then
                Lbls(r, Column).TextAlign = Drawing.ContentAlignment.MiddleRight
            ElseIf GrdTyp = GridType.TextBox Then
                TBs(r, Column).TextAlign = HorizontalAlignment.Right
            ElseIf GrdTyp = GridType.Button Then
                Btns(r, Column).TextAlign = Drawing.ContentAlignment.MiddleRight
            End If
        Next
    End Sub


#End Region

#Region "Drag Label"

    ''' <summary>
    ''' Press position of the current label drag, in grid and data coordinates; -1 until the first
    ''' press after RestOfInit.
    ''' </summary>
    Private DragFromGridRow As Integer
    Private DragFromTextRow As Integer
    Private DragFromGridCol As Integer
    Private DragFromTextCol As Integer
    ''' <summary>
    ''' Records the pressed cell; Lbl_MouseUp completes the drag.
    ''' </summary>
    Private Sub Lbl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim R1 As Integer
        Dim C1 As Integer
        R1 = sender.name.substring(3, 3)
        C1 = sender.name.substring(7, 3)
        DragFromGridRow = R1
        DragFromTextRow = R1 + VertOff
        DragFromGridCol = C1
        DragFromTextCol = C1 + HorOffset

    End Sub
    ''' <summary>
    ''' Finds the cell under the pointer at release and raises LblDrag. The release goes to the
    ''' label that was pressed, so e.X and e.Y are measured from it. Adding that label's position
    ''' converts them to container coordinates, which are matched against the rows of column 0 and
    ''' the columns of row 0.
    ''' </summary>
    Private Sub Lbl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim y As Integer
        Dim RowFound As Integer
        Dim ToRow As Integer
        Dim listy As Integer

        Dim x As Integer
        Dim ColFound As Integer
        Dim ToCol As Integer
        Dim listx As Integer
        Dim r As Integer

        If Lbls Is Nothing Then Exit Sub
        ' No press has been recorded yet.
        If DragFromGridRow <= -1 Then Exit Sub

        ' FIND WHICH cell LBL i AM ON
        y = Lbls(DragFromGridRow, 0).Location.Y + e.Y
        ' -1 means no row contains the release point.
        RowFound = -1
        For r = 0 To HighRow - 1
            listy = Lbls(r, 0).Location.Y
            ' Rows overlap by a pixel, so each row takes listy + 1 to listy + Height - 1; with
            ' Height 24 and rows at 0 and 23, y = 23 belongs to row 0 and y = 30 to row 1.
            If y > listy And y <= (listy + Height - 1) Then
                RowFound = r
                Exit For
            End If
        Next r

        ' FIND WHICH cell LBL i AM ON
        x = Lbls(0, DragFromGridCol).Location.X + e.X
        ' Columns are found the same way from the pressed label's X, using each column's own
        ' width.
        ColFound = -1
        For r = 0 To HighCol - 1
            listx = Lbls(0, r).Location.X
            If x > listx And x <= (listx + Widths(r) - 1) Then
                ColFound = r
                Exit For
            End If
        Next r

        ' A release outside every cell leaves a -1 and raises nothing.
        If (RowFound > -1 And ColFound > -1) Then
            If (RowFound <> DragFromGridRow) Or (ColFound <> DragFromGridCol) Then
                RaiseEvent LblDrag(DragFromGridRow, DragFromTextRow, DragFromGridCol, DragFromTextCol, RowFound, RowFound + VertOff, ColFound, ColFound + HorOffset)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Shared by labels and text boxes; reports the hovered cell in grid and data coordinates,
    ''' parsed from the sender's Name.
    ''' </summary>
    Private Sub CellMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim r As Integer
        Dim c As Integer
        Dim R1 As Integer
        Dim C1 As Integer
        R1 = sender.name.substring(3, 3)
        C1 = sender.name.substring(7, 3)

        RaiseEvent MouseMove(R1, R1 + VertOff, C1, C1 + HorOffset)
        r = 1
    End Sub

#End Region

End Class
