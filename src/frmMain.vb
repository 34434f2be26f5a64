''' <summary>
''' Runs a falling-block game on a 10 by 20 grid of picture boxes, where each cell's ImageLocation
''' string is both its picture and the board state: "image/Normal.jpg" means empty and any other
''' path means filled. The nested Tetorimino holds the active piece as a center cell plus three
''' offsets. The start button clears the board and calls DropNewTetorimino, which spawns a random
''' piece and starts tmDropTimer. Each tick moves the piece down one row, or, when it is blocked,
''' locks it, clears full rows and spawns the next piece. Key handlers erase, change and repaint the
''' shared NowTetorimino, so collision checks skip the piece's own cells.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Indexed (column, row): the first index runs 0 to 9 across and the second 0 to 19 down.
    ''' </summary>
    Dim pbBlocks(9, 19) As PictureBox
    ''' <summary>
    ''' Before the first game this holds an O at (0,0), which frmMain_KeyDown treats as a marker to
    ''' ignore keys; a real piece never matches it because pieces start at row 1 and only move down.
    ''' </summary>
    Dim NowTetorimino As Tetorimino
    ''' <summary>
    ''' Spawn center for every new piece; row 1 leaves room for the offsets of -1 row in J, L and T.
    ''' </summary>
    Dim FirstPoint As Point

    ''' <summary>
    ''' The three non-center cells are kept as offsets from CenterLocation, not absolute cells, and
    ''' are rebuilt from the type letter and the rotation state.
    ''' </summary>
    Private Class Tetorimino 'テトロミノ
        Private _Type As Char
        Private _CenterLocation As Point
        Private _TurnCount As Integer
        Private _Points(2) As Point

        '構造体作成
        Sub New(Type As Char, CenterLocation As Point)
            _Type = Type
            _CenterLocation = CenterLocation
            ' Rotation state starts at 1, the unturned layout from GetTetoriminoPoints.
            _TurnCount = 1
            _Points = frmMain.GetTetoriminoPoints(_Type, 1)
        End Sub

        Public ReadOnly Property Type As Char
            Get
                Return _Type
            End Get
        End Property

        '中心座標
        Public Property CenterLocation As Point
            Get
                Return _CenterLocation
            End Get
            Set(value As Point)
                _CenterLocation = value
            End Set
        End Property

        '中心座標Xのみ
        Public Property X As Integer
            Get
                Return _CenterLocation.X
            End Get
            Set(value As Integer)
                ' Writes the backing field so the center changes in place; the Point returned by
                ' CenterLocation is a structure copy.
                _CenterLocation.X = value
            End Set
        End Property
        '中心座標Yのみ
        Public Property Y As Integer
            Get
                Return _CenterLocation.Y
            End Get
            Set(value As Integer)
                _CenterLocation.Y = value
            End Set
        End Property

        '座標
        Public Property Points As Point()
            Get
                Return _Points
            End Get
            Set(value() As Point)
                _Points = value
            End Set
        End Property

        '前回転
        Public Sub TurnForwardTetorimino()
            If _Type = "O" Then Exit Sub '回転しないテトロミノは回転しない
            If _Type = "I" OrElse _Type = "S" OrElse _Type = "Z" Then '回転数1~2のテトロミノ
                _TurnCount += 1
                ' I, S and Z have only two states, so turning past 2 wraps to 1 and the piece
                ' toggles between its horizontal and vertical layouts.
                If _TurnCount > 2 Then _TurnCount = 1
            Else '回転数1~4のテトロミノ
                _TurnCount += 1
                If _TurnCount > 4 Then _TurnCount = 1
            End If
            ' Offsets are rebuilt from the state number rather than turned step by step, so
            ' TurnBackTetorimino after TurnForwardTetorimino gives exactly the same offsets.
            _Points = frmMain.GetTetoriminoPoints(_Type, _TurnCount)
        End Sub

        '後ろ回転
        Public Sub TurnBackTetorimino()
            If _Type = "O" Then Exit Sub
            If _Type = "I" OrElse _Type = "S" OrElse _Type = "Z" Then
                _TurnCount -= 1
                If _TurnCount < 1 Then _TurnCount = 2
            Else
                _TurnCount -= 1
                If _TurnCount < 1 Then _TurnCount = 4
            End If
            _Points = frmMain.GetTetoriminoPoints(_Type, _TurnCount)
        End Sub

        '落下
        Public Sub DownTetorimino()
            ' Only the center moves; the offsets are relative, so the whole shape shifts down one
            ' row.
            _CenterLocation.Y += 1
        End Sub

        '同一判定
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim Other As Tetorimino = TryCast(obj, Tetorimino)
            ' Compares type and center only, ignoring rotation; it is used against the pre-game
            ' marker piece.
            Return Other IsNot Nothing AndAlso Other.Type = _Type AndAlso Other.CenterLocation = _CenterLocation
        End Function

    End Class

    'テトロミノ座標取得: 中心以外の3マス (状態1から時計回りに回転)
    Private Shared Function GetTetoriminoPoints(Type As Char, TurnCount As Integer) As Point()
        Dim Points() As Point
        Select Case Type
            Case "I"
                Points = {New Point(-1, 0), New Point(1, 0), New Point(2, 0)}
            Case "O"
                Points = {New Point(1, 0), New Point(0, 1), New Point(1, 1)}
            Case "S"
                Points = {New Point(1, 0), New Point(-1, 1), New Point(0, 1)}
            Case "Z"
                Points = {New Point(-1, 0), New Point(0, 1), New Point(1, 1)}
            Case "J"
                Points = {New Point(-1, -1), New Point(-1, 0), New Point(1, 0)}
            Case "L"
                Points = {New Point(1, -1), New Point(-1, 0), New Point(1, 0)}
            ' Any letter not listed falls back to the T layout.
            Case Else 'T
                Points = {New Point(0, -1), New Point(-1, 0), New Point(1, 0)}
        End Select
        ' Each pass turns every offset a quarter turn with (x, y) to (-y, x), which is clockwise
        ' on screen because Y grows downward. For example, T offsets (0,-1), (-1,0), (1,0) become
        ' (1,0), (0,-1), (0,1) in state 2; state 1 skips the loop.
        For n As Integer = 2 To TurnCount
            For k As Integer = 0 To 2
                Points(k) = New Point(-Points(k).Y, Points(k).X)
            Next
        Next
        Return Points
    End Function

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For i As Integer = 0 To 9
            For j As Integer = 0 To 19
                pbBlocks(i, j) = New PictureBox()
                ' 24-pixel cells starting at pixel (13, 42) on the form.
                pbBlocks(i, j).Location = New Point(13 + 24 * i, 42 + 24 * j)
                pbBlocks(i, j).Size = New Size(24, 24)
                ' WaitOnLoad makes Load block until the image is read.
                pbBlocks(i, j).WaitOnLoad = True
                pbBlocks(i, j).ImageLocation = "image/Normal.jpg"
                pbBlocks(i, j).Load()
                Me.Controls.Add(pbBlocks(i, j))
            Next j
        Next i

        '最初のテトロミノ座標位置
        FirstPoint = New Point(4, 1)
        NowTetorimino = New Tetorimino("O", New Point(0, 0))
    End Sub

    '描画
    Private Sub PaintTetorimino(trn As Tetorimino)
        '中心座標描画
        pbBlocks(trn.CenterLocation.X, trn.CenterLocation.Y).ImageLocation = "image/" & trn.Type & ".jpg"
        pbBlocks(trn.CenterLocation.X, trn.CenterLocation.Y).Load()
        'テトロミノ座標描画
        For Each elm As Point In trn.Points
            ' The absolute cell is center plus offset, so callers check bounds before each move or
            ' turn.
            pbBlocks(trn.CenterLocation.X + elm.X, trn.CenterLocation.Y + elm.Y).ImageLocation = "image/" & trn.Type & ".jpg"
            pbBlocks(trn.CenterLocation.X + elm.X, trn.CenterLocation.Y + elm.Y).Load()
        Next
    End Sub

    '消去
    Private Sub EraseTetorimino(trn As Tetorimino)
        '中心座標消去
        pbBlocks(trn.CenterLocation.X, trn.CenterLocation.Y).ImageLocation = "image/Normal.jpg"
        pbBlocks(trn.CenterLocation.X, trn.CenterLocation.Y).Load()
        'テトロミノ座標消去
        For Each elm As Point In trn.Points
            ' Erasing writes the same empty path that every collision check compares against.
            pbBlocks(trn.CenterLocation.X + elm.X, trn.CenterLocation.Y + elm.Y).ImageLocation = "image/Normal.jpg"
            pbBlocks(trn.CenterLocation.X + elm.X, trn.CenterLocation.Y + elm.Y).Load()
        Next
    End Sub

    '開始処理
    Private Sub btnGameStart_Click(sender As Object, e As EventArgs) Handles btnGameStart.Click
        For i As Integer = 0 To 9
            For j As Integer = 0 To 19
                ' Resets every cell to empty before the first piece is spawned.
                pbBlocks(i, j).ImageLocation = "image/Normal.jpg"
                pbBlocks(i, j).Load()
            Next
        Next

        DropNewTetorimino()
    End Sub

    '新しいテトロミノ落下処理
    Private Sub DropNewTetorimino()
        Randomize()
        Dim Type As Char
        Do
            ' Rnd returns a value in [0, 1), so 7 * Rnd() + 1 lies in [1, 8) and Int gives 1 to 7,
            ' one per type; for example, 0.5 gives 4.5, hence Z.
            Select Case CInt(Int(7 * Rnd() + 1)) 'テトロミノランダム
                Case 1
                    Type = "I"
                Case 2
                    Type = "O"
                Case 3
                    Type = "S"
                Case 4
                    Type = "Z"
                Case 5
                    Type = "J"
                Case 6
                    Type = "L"
                Case 7
                    Type = "T"
            End Select
        Loop While Type = Nothing
        ' Each new piece starts in rotation state 1 at FirstPoint.
        NowTetorimino = New Tetorimino(Type, Me.FirstPoint) '新しいテトロミノ作成
        tmDropTimer.Start() '落下開始
        PaintTetorimino(NowTetorimino) '描画
    End Sub

    '落下処理
    Private Sub tmDropTimer_Tick(sender As Object, e As EventArgs) Handles tmDropTimer.Tick
        '最下部到達確認
        Dim tList As List(Of Point) = NowTetorimino.Points.ToList
        '中心座標も判定対象に
        tList.Add(New Point(0, 0))
        ' Adding (0,0) lets the center cell take part in the checks alongside the three offsets.
        For Each NowP As Point In tList
            '一番下の座標取得
            If NowTetorimino.Y + NowP.Y + 1 > 19 Then  '1進めると最下部を超えてしまう場合
                ' Any cell that would pass row 19 locks the piece where it is: the timer stops,
                ' full rows are cleared and the next piece is spawned.
                tmDropTimer.Stop()
                CheckLineClear()
                DropNewTetorimino() '新しいテトロミノ作成
                Exit Sub
            End If

            '落下先確認
            If pbBlocks(NowTetorimino.X + NowP.X, NowTetorimino.Y + NowP.Y + 1).ImageLocation <> "image/Normal.jpg" Then '1進めると空白でない場合
                ' A filled cell below is ignored when another cell of the same piece sits directly
                ' under this one; in a vertical I, the upper cells see the piece's own lower
                ' cells.
                Dim OtherCheck As Boolean = True
                For Each SameP As Point In tList
                    If NowP.X = SameP.X And NowP.Y + 1 = SameP.Y Then  'ブロック同士の断絶チェック
                        OtherCheck = False
                    End If
                Next
                If OtherCheck = True Then
                    tmDropTimer.Stop()
                    CheckLineClear()
                    DropNewTetorimino() '新しいテトロミノ作成
                    Exit Sub
                End If
            End If
        Next

        '消去と描画
        EraseTetorimino(NowTetorimino)
        ' The erase above must use the old center, so it runs before this move, and the paint then
        ' colors the new cells.
        NowTetorimino.DownTetorimino()
        PaintTetorimino(NowTetorimino)
    End Sub

    '揃列列確認
    Private Sub CheckLineClear()
        ' Collects full rows by scanning top to bottom, then removes them in that ascending order.
        Dim LineClearList As New List(Of Integer)
        Dim LineCheckResult As Boolean
        For j As Integer = 0 To 19
            LineCheckResult = True
            For i As Integer = 0 To 9
                ' A row is full when none of its ten cells holds the empty path.
                If pbBlocks(i, j).ImageLocation = "image/Normal.jpg" Then LineCheckResult = False
            Next
            If LineCheckResult = True Then LineClearList.Add(j)
        Next
        For Each LClInt As Integer In LineClearList
            For i As Integer = 0 To 9
                ' Copies each row from the one above, from the cleared row up to row 1, then
                ' blanks row 0. The ascending order keeps later row numbers valid: when clearing
                ' rows 18 and 19, the shift for 18 changes only rows 0 to 18, so row 19 is still
                ' full when its turn comes.
                For j As Integer = LClInt To 1 Step -1
                    pbBlocks(i, j).ImageLocation = pbBlocks(i, j - 1).ImageLocation
                Next
                pbBlocks(i, 0).ImageLocation = "image/Normal.jpg"
            Next
        Next


    End Sub

    '入力処理
    Private Sub frmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Ignores input until a game has replaced the marker piece.
        If NowTetorimino.Equals(New Tetorimino("O", New Point(0, 0))) Then Exit Sub

        '回転
        If e.KeyCode = Keys.Up Then
            '先に回転先を確認
            NowTetorimino.TurnForwardTetorimino()
            ' Turns forward only to read the next state's offsets, then turns back, so the piece
            ' is unchanged unless every check passes.
            Dim tList As List(Of Point) = NowTetorimino.Points.ToList
            NowTetorimino.TurnBackTetorimino()
            For Each NowP As Point In tList
                ' The center needs no check because turning never moves it; only the three new
                ' offsets are tested against the grid bounds.
                If NowTetorimino.X + NowP.X < 0 Or NowTetorimino.X + NowP.X > 9 Or NowTetorimino.Y + NowP.Y < 0 Or NowTetorimino.Y + NowP.Y > 19 Then  '回転先が範囲外の場合
                    Exit Sub
                End If
                If pbBlocks(NowTetorimino.X + NowP.X, NowTetorimino.Y + NowP.Y).ImageLocation <> "image/Normal.jpg" Then '回転先が空白でない場合
                    ' A filled target cell is allowed only when it is one of the piece's current
                    ' offsets, since those cells are erased before painting.
                    Dim OtherCheck As Boolean = True
                    For Each SameP As Point In NowTetorimino.Points
                        If NowP.X = SameP.X And NowP.Y = SameP.Y Then   'ブロック同士の断絶チェック
                            OtherCheck = False
                        End If
                    Next
                    If OtherCheck = True Then
                        Exit Sub
                    End If
                End If
            Next

            EraseTetorimino(NowTetorimino)
            NowTetorimino.TurnForwardTetorimino()
            PaintTetorimino(NowTetorimino)
        End If

        '左右移動
        If e.KeyCode = Keys.Right Or e.KeyCode = Keys.Left Then
            Dim MoveX, WallJudgeX As Integer
            Select Case e.KeyCode
                Case Keys.Right
                    MoveX = 1
                    ' WallJudgeX is the first column outside the grid in the move direction; a
                    ' one-step move from inside the grid reaches exactly that value, so an
                    ' equality test is enough.
                    WallJudgeX = 10
                Case Keys.Left
                    MoveX = -1
                    WallJudgeX = -1
            End Select
            Dim tList As List(Of Point) = NowTetorimino.Points.ToList
            '中心座標も判定対象に
            tList.Add(New Point(0, 0))
            For Each NowP As Point In tList
                If NowTetorimino.X + NowP.X + MoveX = WallJudgeX Then '壁まで進めた場合
                    Exit Sub
                End If
                If pbBlocks(NowTetorimino.X + NowP.X + MoveX, NowTetorimino.Y + NowP.Y).ImageLocation <> "image/Normal.jpg" Then '1進めると空白でない場合
                    Dim OtherCheck As Boolean = True
                    For Each SameP As Point In tList
                        If NowP.X + MoveX = SameP.X And NowP.Y = SameP.Y Then   'ブロック同士の断絶チェック
                            OtherCheck = False
                        End If
                    Next
                    If OtherCheck = True Then
                        Exit Sub
                    End If
                End If
            Next

            EraseTetorimino(NowTetorimino)
            ' Only the center moves; the offsets follow it.
            NowTetorimino.X += MoveX

            PaintTetorimino(NowTetorimino)
        End If

        'ドロップ短縮化
        If e.KeyCode = Keys.Down Then
            ' While Down is held, the piece drops one row every 100 ms, until frmMain_KeyUp sets
            ' 1000 ms.
            tmDropTimer.Interval = 100
        End If

    End Sub

    Private Sub btnGameStart_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles btnGameStart.PreviewKeyDown
        ' Forwards keys from the start button's preview event to the form handler, building a
        ' KeyEventArgs from the key code alone.
        frmMain_KeyDown(sender, New KeyEventArgs(e.KeyCode))
    End Sub

    Private Sub frmMain_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        'ドロップ長短縮化解除
        If e.KeyCode = Keys.Down Then
            ' Releasing Down sets the drop interval to one row per 1000 ms.
            tmDropTimer.Interval = 1000
        End If
    End Sub
End Class
