''' <summary>
''' Drives a real frmMain, made as My.Application makes its main form and shown, through its own
''' events and controls: the cells are the PictureBoxes in its Controls, their state the ImageLocation.
''' </summary>
Public Class GameTests
    Implements IDisposable

    ''' <summary>
    ''' Flags includes NonPublic so reflection can reach members that are not public, such as
    ''' OnCreateMainForm, MainForm's backing members and tmDropTimer.
    ''' </summary>
    Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Const EmptyCell As String = "image/Normal.jpg"
    ReadOnly Form As Form

    Public Sub New()
        ' MainForm is only read after OnCreateMainForm has run on this fresh application object,
        ' so each test gets its own new frmMain.
        Dim App As Object = Activator.CreateInstance(GetType(Tetris.frmMain).Assembly.GetType("Tetris.My.MyApplication"))
        Raise(App, "OnCreateMainForm")
        Form = App.GetType().GetProperty("MainForm", Flags).GetValue(App)
        ' The form is shown because Control.Visible reports True only when the form itself is
        ' visible, which StartShowsAnEmptyBoard depends on.
        Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

    'コントロール自身がイベントを起こすときの On... メソッドを呼ぶ
    Private Shared Sub Raise(Target As Object, Method As String, ParamArray Args() As Object)
        ' GetMethod returns Nothing for an unknown name, so a misspelt method fails here with a
        ' NullReferenceException rather than being skipped.
        Target.GetType().GetMethod(Method, Flags).Invoke(Target, Args)
    End Sub

    Private ReadOnly Property DropTimer As Timer
        Get
            Return Form.GetType().GetProperty("tmDropTimer", Flags).GetValue(Form)
        End Get
    End Property

    Private Sub StartGame()
        DirectCast(Form.Controls("btnGameStart"), Button).PerformClick()
    End Sub

    Private Sub Press(Key As Keys)
        Raise(Form, "OnKeyDown", New KeyEventArgs(Key))
    End Sub

    Private Sub Tick()
        ' Invoking OnTick runs the Tick handlers at once, so each call is exactly one drop step,
        ' whatever the Interval or Enabled state is.
        Raise(DropTimer, "OnTick", EventArgs.Empty)
    End Sub

    Private Function Cell(Column As Integer, Row As Integer) As PictureBox
        ' Single throws unless exactly one PictureBox sits at the spot; for example, Cell(4, 1)
        ' looks for Location (109, 66).
        Return Form.Controls.OfType(Of PictureBox)().Single(Function(c) c.Location = New Point(13 + 24 * Column, 42 + 24 * Row))
    End Function

    '空白以外のマス (列, 行の順)
    Private Function Filled() As Point()
        ' This reverses Cell's mapping: (109, 66) gives ((109 - 13) \ 24, (66 - 42) \ 24) = (4,
        ' 1). Sorting by column and then row makes the arrays comparable with Assert.Equal,
        ' whatever the order of Controls.
        Return Form.Controls.OfType(Of PictureBox)().Where(Function(c) c.ImageLocation <> EmptyCell).
            Select(Function(c) New Point((c.Left - 13) \ 24, (c.Top - 42) \ 24)).
            OrderBy(Function(p) p.X).ThenBy(Function(p) p.Y).ToArray()
    End Function

    Private Shared Function Moved(Cells As Point(), X As Integer, Y As Integer) As Point()
        Return Cells.Select(Function(p) New Point(p.X + X, p.Y + Y)).ToArray()
    End Function

    '指定のテトロミノが出るまでスタートし直す
    Private Sub StartWith(Type As Char)
        ' Only the image at (4, 1) is checked, because every new piece covers that cell, as
        ' GameStart's test asserts.
        For Attempt As Integer = 1 To 500
            StartGame()
            If Cell(4, 1).ImageLocation = "image/" & Type & ".jpg" Then Exit Sub
        Next
        Assert.Fail("no " & Type & " piece in 500 starts")
    End Sub

    '落下中のテトロミノが上3行を出て、着地して次のテトロミノが上に出るまで落とす
    Private Sub DropUntilLanded()
        ' One counter serves both loops, so the 40-tick limit covers the whole fall: first leaving
        ' rows 0 to 2, then a new piece appearing there after landing.
        Dim Ticks As Integer = 0
        Do
            Tick()
            Ticks += 1
        Loop Until Not Filled().Any(Function(p) p.Y < 3) OrElse Ticks > 40
        Do
            Tick()
            Ticks += 1
        Loop Until Filled().Any(Function(p) p.Y < 3) OrElse Ticks > 40
        ' Either loop also stops once past 40 ticks, so this assert is what tells a timeout apart
        ' from a landing.
        Assert.True(Ticks <= 40, "no landing in 40 ticks")
    End Sub

    <Fact>
    Sub StartShowsAnEmptyBoard()
        Assert.Equal("Tetris", Form.Text)
        Assert.True(Form.Controls("btnGameStart").Visible)
        Dim Cells = Form.Controls.OfType(Of PictureBox)().ToList()
        ' There are 200 cells, matching the 10 columns (0 to 9) by 20 rows (0 to 19) that the
        ' tests address.
        Assert.Equal(200, Cells.Count)
        Assert.All(Cells, Sub(c) Assert.Equal(EmptyCell, c.ImageLocation))
    End Sub

    <Fact>
    Sub GameStartShowsOnePieceAtTheTopAndStartsOverOnAnEmptyBoard()
        StartGame()
        Dim Piece = Filled()
        Assert.Equal(4, Piece.Length)
        ' All filled cells share one image, so the new piece is drawn in a single image.
        Assert.Single(Form.Controls.OfType(Of PictureBox)().Select(Function(c) c.ImageLocation).Where(Function(s) s <> EmptyCell).Distinct())
        Assert.Contains(New Point(4, 1), Piece)
        Assert.All(Piece, Sub(p) Assert.True(p.X >= 3 AndAlso p.X <= 6 AndAlso p.Y <= 3))
        Assert.True(DropTimer.Enabled)

        Tick()
        ' The block is set after a tick, and the count of 4 below shows that GameStart clears it
        ' and any earlier piece.
        Cell(0, 19).ImageLocation = "image/T.jpg"
        StartGame()
        Assert.Equal(4, Filled().Length)
        Assert.Contains(New Point(4, 1), Filled())
    End Sub

    <Fact>
    Sub PieceFallsARowATickAndLandsOnTheFloorOrABlock()
        StartGame()
        Dim Before = Filled()
        Tick()
        Assert.Equal(Moved(Before, 0, 1), Filled())

        DropUntilLanded()
        ' That makes 8 cells: the landed piece on row 19 plus the next piece at the top.
        Assert.Equal(8, Filled().Length)
        Assert.Contains(Filled(), Function(p) p.Y = 19)

        StartGame()
        ' These blocks span columns 3 to 6, where every new piece starts, so the piece must stop
        ' on row 9 and never pass row 10.
        For Column As Integer = 3 To 6
            Cell(Column, 10).ImageLocation = "image/T.jpg"
        Next
        DropUntilLanded()
        Assert.Equal(12, Filled().Length)
        Assert.Contains(Filled(), Function(p) p.Y = 9)
        Assert.DoesNotContain(Filled(), Function(p) p.Y > 10)
    End Sub

    <Theory>
    <InlineData(1, 0, 8)>
    <InlineData(2, 0, 8)>
    <InlineData(1, 1, 17)>
    Sub FullRowsGoWhenAPieceLandsAndTheRowsAboveMoveDown(Rows As Integer, FirstColumn As Integer, FilledAfter As Integer)
        StartGame()
        ' Rows = 2 fills rows 18 and 19. The expected counts work out as follows. One full row
        ' gives 10 + 4 - 10 + 4 = 8. Two full rows also give 8. Row 19 with column 0 empty gives 9
        ' + 4 + 4 = 17.
        For Row As Integer = 20 - Rows To 19
            For Column As Integer = FirstColumn To 9
                Cell(Column, Row).ImageLocation = "image/T.jpg"
            Next
        Next
        DropUntilLanded()
        Dim Cells = Filled()
        Assert.Equal(FilledAfter, Cells.Length)
        If FirstColumn = 0 Then '揃った行は消え、着地したテトロミノが最下行まで下がる
            Assert.Equal(4, Cells.Count(Function(p) p.Y >= 17))
            Assert.Contains(Cells, Function(p) p.Y = 19)
        Else '空白のある行は残る
            Assert.Equal(9, Cells.Count(Function(p) p.Y = 19))
        End If
    End Sub

    <Fact>
    Sub LeftAndRightMoveAColumnUntilTheWallOrABlock()
        StartGame()
        Dim Before = Filled()
        Press(Keys.Right)
        Assert.Equal(Moved(Before, 1, 0), Filled())
        Press(Keys.Left)
        Assert.Equal(Before, Filled())

        ' Six presses are more than a piece starting at column 3 or more needs, so the extra
        ' presses test the wall.
        For n As Integer = 1 To 6
            Press(Keys.Left)
        Next
        Before = Filled()
        Assert.Equal(0, Before.Min(Function(p) p.X))
        Press(Keys.Left)
        Assert.Equal(Before, Filled())

        ' Last is the rightmost column's lowest cell, so the block is placed directly right of the
        ' piece.
        Dim Rightmost = Before.Last()
        Cell(Rightmost.X + 1, Rightmost.Y).ImageLocation = "image/T.jpg"
        Before = Filled()
        Press(Keys.Right)
        Assert.Equal(Before, Filled())
    End Sub

    <Fact>
    Sub UpTurnsEachPieceThroughItsStates()
        For Each Type As Char In "IOSZJLT"
            StartWith(Type)
            Dim Before = Filled()
            Press(Keys.Up)
            If Type = "O" Then
                Assert.Equal(Before, Filled())
                Continue For
            End If
            '中心 (4, 1) の周りに時計回り 1/4 回転
            Dim Turned = Before.Select(Function(p) New Point(4 - (p.Y - 1), 1 + (p.X - 4))).OrderBy(Function(p) p.X).ThenBy(Function(p) p.Y)
            Assert.Equal(Turned, Filled())
            ' I, S and Z take one more press to come back, because this loop runs 2 To 2. The
            ' others take three more presses with 2 To 4.
            For n As Integer = 2 To If("ISZ".Contains(Type), 2, 4)
                Press(Keys.Up)
            Next
            Assert.Equal(Before, Filled())
        Next
    End Sub

    <Fact>
    Sub TurnIsRefusedOffTheBoardOrIntoABlock()
        StartWith("I")
        Cell(4, 3).ImageLocation = "image/T.jpg"
        Dim Before = Filled()
        Press(Keys.Up)
        Assert.Equal(Before, Filled())

        StartWith("I")
        Press(Keys.Up)
        For n As Integer = 1 To 5
            Press(Keys.Left)
        Next
        Before = Filled()
        Assert.All(Before, Sub(p) Assert.Equal(0, p.X))
        Press(Keys.Up)
        Assert.Equal(Before, Filled())
    End Sub

    <Fact>
    Sub DownHeldDropsEvery100MillisecondsAndReleasedEvery1000()
        StartGame()
        Press(Keys.Down)
        ' Only Interval is checked, so the test does not depend on the timer firing.
        Assert.Equal(100, DropTimer.Interval)
        Raise(Form, "OnKeyUp", New KeyEventArgs(Keys.Down))
        Assert.Equal(1000, DropTimer.Interval)
    End Sub

    <Fact>
    Sub ArrowKeysBeforeTheStartChangeNothing()
        For Each Key In {Keys.Right, Keys.Right, Keys.Left, Keys.Up}
            Press(Key)
        Next
        ' No piece exists before GameStart, so key presses must not draw any cells.
        Assert.Empty(Filled())
    End Sub

    <Fact>
    Sub ArrowKeysOnTheStartButtonMoveThePiece()
        StartGame()
        Dim Before = Filled()
        ' The start button has just been clicked, so arrow keys can arrive through its
        ' PreviewKeyDown, and they must still move the piece.
        Raise(Form.Controls("btnGameStart"), "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Right))
        Assert.Equal(Moved(Before, 1, 0), Filled())
    End Sub
End Class
