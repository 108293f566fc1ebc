''' <summary>
''' Each test builds an LAGrid on the shared GroupBox, creates it at the origin, fills its Texts,
''' Colors, TrueFalses or Imgs arrays, then calls Display or a scroll method and reads the resulting
''' controls back from the GroupBox by their generated names. VertOffset decides which text row each
''' grid row shows, and scrolling clamps it so the last grid row never goes past the last text row.
''' Properties such as AlternateColors and GridRows are set around Create, so the order of these
''' calls matters.
''' </summary>
Public Class LAGridTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets an empty GroupBox and the
    ''' generated control names never clash.
    ''' </summary>
    Private GB As New GroupBox

    Private Function NewGrid(ByVal Type As LAGrid.LAGrid.GridType, ByVal Rows As Integer, ByVal Cols As Integer) As LAGrid.LAGrid
        Dim Grid As New LAGrid.LAGrid(GB, Type, Rows, Cols)
        Grid.Create(New Point(0, 0))
        Return Grid
    End Function

    ''' <summary>
    ''' Label names are "LB-" plus the row and column, each padded to three digits, so row 1, column
    ''' 1 is "LB-001-001". A name that is absent returns Nothing, which
    ''' GridRowsCanBeSetBeforeCreateAndAfterDispose relies on.
    ''' </summary>
    Private Function Lbl(ByVal r As Integer, ByVal c As Integer) As Label
        Return GB.Controls("LB-" & r.ToString("D3") & "-" & c.ToString("D3"))
    End Function

    <Fact>
    Public Sub DisplayShowsTextsAndColours()
        Dim Grid = NewGrid(LAGrid.LAGrid.GridType.Label, 3, 2)
        Grid.Texts(1, 1) = "-4"
        Grid.Colors(1, 1) = Color.Red
        Grid.TextColors(1, 1) = Color.Blue
        Grid.Display()
        Assert.Equal("-4", Lbl(1, 1).Text)
        Assert.Equal(Color.Red.ToArgb, Lbl(1, 1).BackColor.ToArgb)
        Assert.Equal(Color.Blue.ToArgb, Lbl(1, 1).ForeColor.ToArgb)
    End Sub

    <Fact>
    Public Sub ScrollShowsLaterRowsAndStopsAtTheEnds()
        Dim Grid = NewGrid(LAGrid.LAGrid.GridType.Label, 3, 1)
        Dim i As Integer
        ' Setting RowsofText to 10 before filling Texts makes rows 0 to 9 exist.
        Grid.RowsofText = 10
        For i = 0 To 9
            Grid.Texts(i, 0) = "T" & i
        Next
        Grid.ScrollDown(4)
        Assert.Equal({"T4", "T5", "T6"}, {Lbl(0, 0).Text, Lbl(1, 0).Text, Lbl(2, 0).Text})
        ' 10 text rows in 3 grid rows: the offset stops at 7.
        Grid.ScrollDown(100)
        ' The offset stops at 10 - 3 = 7.
        Assert.Equal(7, Grid.VertOffset)
        Assert.Equal({"T7", "T8", "T9"}, {Lbl(0, 0).Text, Lbl(1, 0).Text, Lbl(2, 0).Text})
        Grid.ScrollUp(100)
        Assert.Equal(0, Grid.VertOffset)
        Assert.Equal("T0", Lbl(0, 0).Text)
        ' Rows past the data show blank.
        Grid.VertOffset = 9
        ' Setting VertOffset directly does not redraw, so Display is called here.
        Grid.Display()
        Assert.Equal({"T9", "", ""}, {Lbl(0, 0).Text, Lbl(1, 0).Text, Lbl(2, 0).Text})
    End Sub

    <Fact>
    Public Sub CellWithoutColourTakesAlternatingColour()
        ' AlternateColors is set before Create because this test builds the grid itself instead of
        ' using NewGrid.
        Dim Grid As New LAGrid.LAGrid(GB, LAGrid.LAGrid.GridType.Label, 3, 2)
        Grid.AlternateColors = True
        Grid.Create(New Point(0, 0))
        Grid.Colors(1, 1) = Color.Red
        Grid.Display()
        Assert.Equal(Color.White.ToArgb, Lbl(0, 0).BackColor.ToArgb)
        Assert.Equal(Color.LightGray.ToArgb, Lbl(1, 0).BackColor.ToArgb)
        Assert.Equal(Color.Red.ToArgb, Lbl(1, 1).BackColor.ToArgb)
        ' A highlight goes onto the labels only, so the redisplay removes it.
        Grid.HighLight(1)
        Assert.Equal(Color.Yellow.ToArgb, Lbl(1, 0).BackColor.ToArgb)
        Grid.UnHighLightAll()
        Assert.Equal(Color.LightGray.ToArgb, Lbl(1, 0).BackColor.ToArgb)
    End Sub

    <Fact>
    Public Sub CheckBoxGridShowsTrueFalses()
        Dim Grid = NewGrid(LAGrid.LAGrid.GridType.CheckBox, 2, 2)
        Dim Toggles As Integer = 0
        ' The counter shows that neither Display nor scrolling raises Toggle.
        AddHandler Grid.Toggle, Sub(gr As Integer, tr As Integer, c As Integer, chk As Boolean) Toggles += 1
        Grid.RowsofTF = 5
        Grid.TrueFalses(1, 0) = True
        Grid.TrueFalses(4, 1) = True
        Grid.Display()
        ' Check boxes are named "CB-" plus the row and column, each padded to three digits.
        Dim CB = Function(r As Integer, c As Integer) CType(GB.Controls("CB-" & r.ToString("D3") & "-" & c.ToString("D3")), CheckBox).Checked
        Assert.Equal({False, True}, {CB(0, 0), CB(1, 0)})
        ' 5 rows in 2 grid rows: the offset stops at 3, so grid row 1 shows row 4.
        Grid.ScrollDown(10)
        Assert.Equal({False, True}, {CB(1, 0), CB(1, 1)})
        Assert.Equal(0, Toggles)
    End Sub

    <Fact>
    Public Sub LabelClickRaisesGridAndTextRow()
        Dim Grid = NewGrid(LAGrid.LAGrid.GridType.Label, 3, 2)
        Dim Got As String = ""
        AddHandler Grid.Click, Sub(gr As Integer, tr As Integer, gc As Integer, tc As Integer, lft As Boolean) Got = gr & "," & tr & "," & gc & "," & tc & "," & lft
        Grid.RowsofText = 6
        Grid.ScrollDown(2)
        ' OnClick is protected on Control, so it is called through reflection to fake a mouse
        ' click.
        Dim OnClick = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        OnClick.Invoke(Lbl(1, 1), {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
        ' After ScrollDown(2), grid row 1 shows text row 1 + 2 = 3. The columns are not scrolled,
        ' so both are 1, and the left button gives True.
        Assert.Equal("1,3,1,1,True", Got)
        OnClick.Invoke(Lbl(0, 0), {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
        Assert.Equal("0,2,0,0,False", Got)
    End Sub

    <Fact>
    Public Sub TextColumnsBeyondTheGridSurviveMoreRows()
        Dim Grid = NewGrid(LAGrid.LAGrid.GridType.Label, 3, 2)
        Grid.ColsofText = 4
        Grid.Texts(0, 3) = "X"
        Grid.RowsofText = 10
        ' Text column 3 now shows in grid column 1 (3 - 2).
        Grid.ScrollRight(2)
        Assert.Equal("X", Lbl(0, 1).Text)
        ' More grid rows than text rows regrow the texts the same way.
        Grid.GridRows = 12
        Assert.Equal("X", Grid.Texts(0, 3))
    End Sub

    <Fact>
    Public Sub GridRowsCanBeSetBeforeCreateAndAfterDispose()
        Dim Grid As New LAGrid.LAGrid(GB, LAGrid.LAGrid.GridType.Label, 3, 2)
        ' GridRows is set before Create, so Create builds four rows.
        Grid.GridRows = 4
        Grid.Create(New Point(0, 0))
        Assert.NotNull(Lbl(3, 1))
        Grid.Dispose()
        ' After Dispose, a smaller GridRows is used on the next Create, so row 2 no longer exists.
        Grid.GridRows = 2
        Grid.Create(New Point(0, 0))
        Assert.NotNull(Lbl(1, 1))
        Assert.Null(Lbl(2, 1))
    End Sub

    <Fact>
    Public Sub UpDownBoxesSitInTheirCells()
        Dim Grid = NewGrid(LAGrid.LAGrid.GridType.UpDown, 2, 2)
        ' Columns of 70 start at 0 and 69, as in GridLocation.
        Assert.Equal(New Point(69, 23), GB.Controls("UD-001-001").Location)
    End Sub

    <Fact>
    Public Sub ClearRemovesImages()
        Dim Grid = NewGrid(LAGrid.LAGrid.GridType.Label, 2, 2)
        ' TurnOnImgs lets the labels show Imgs, so the Null check below shows that Clear removed
        ' the bitmap.
        Grid.TurnOnImgs = True
        Grid.Imgs(0, 0) = New Bitmap(4, 4)
        Grid.Clear()
        Grid.Display()
        Assert.Null(Lbl(0, 0).Image)
    End Sub
End Class
