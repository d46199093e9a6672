' Implements a text terminal on top of a TextBox. Characters, including a small set of ANSI escape
' sequences, go through TWETERM_AddString into a 24-row ring of line buffers, with a parallel ring
' of attribute characters. A 30 ms timer calls TWETERM_Refresh. While the dirty flag is set, that
' flattens the ring into Text and a matching attribute string, then repaints. With double
' buffering on, OnPaint draws every cell itself, inverting reverse-attribute cells, the cursor
' cell and, during a flash, the whole screen. Mouse handlers freeze window drawing with
' LockWindowUpdate until a later rebuild releases it.
Imports System.Text

''' <summary>
''' A TextBox subclass that takes the place and look of a given TextBox. cursor_l is the visible row
''' (0 to 23) and cursor_c the column, both counted from the top left of the screen, not of the
''' ring.
''' </summary>
Public Class ClsTWETermDblBuff
    Inherits TextBox
    ''' <summary>
    ''' カーソル位置
    ''' </summary>
    Public cursor_l, cursor_c As Integer

    ''' <summary>
    ''' 画面データ（１行）
    ''' </summary>
    Public astr_screen() As StringBuilder

    ''' <summary>
    ''' Parallel to astr_screen, one character per screen character: Chr(32 + attribute bits), so
    ''' bold plus reverse is Chr(35). Every path that grows a screen line grows this one by the same
    ''' amount, which keeps Text and textAttr index-aligned for OnPaint.
    ''' </summary>
    Public astr_screen_attr() As StringBuilder

    ''' <summary>
    ''' テキスト記憶先頭行
    ''' </summary>
    Public end_l As Integer

    ''' <summary>
    ''' 使用色
    ''' </summary>
    Public numColTermText As Integer

    ''' <summary>
    ''' Attribute bits set by ESC[...m and stamped onto each character written afterwards.
    ''' </summary>
    Public global_attr As Integer
    Public Const ATTR_REVERSE_MASK As Integer = 1
    Public Const ATTR_BOLD_MASK As Integer = 2

    Private txtTerm As TextBox
    Private textAttr As String
    Private WithEvents timerRefresh As Timer

    ''' <summary>
    ''' Offset in Text where the cursor's row starts, counting two characters for each preceding
    ''' CrLf.
    ''' </summary>
    Private cursor_sidx_head As Integer

    ''' <summary>
    ''' Highest row index: the ring holds 24 lines, slots 0 to 23.
    ''' </summary>
    Private Const max_line As Integer = 23
    ''' <summary>
    ''' Column at which the next character wraps the line.
    ''' </summary>
    Private Const max_col As Integer = 79

    Private colTermText() As Color
    Private colTermBack() As Color
    ''' <summary>
    ''' Every change sets this; the timer rebuilds Text only while it is true. It starts true so the
    ''' first tick draws the empty screen.
    ''' </summary>
    Private bDirty As Boolean = True
    ''' <summary>
    ''' Ticks left before a forced rebuild. Mouse handlers set it so a locked window gets released
    ''' even if no output arrives.
    ''' </summary>
    Private iHoldUpdateCount As Integer = 0
    Private bLocked As Boolean = False
    Private myFont As Font '基本フォント

    Private bOptDblBuf As Boolean
    ''' <summary>
    ''' Ticks left during which OnPaint inverts every cell.
    ''' </summary>
    Private nInvertDisp As Integer = 0 '反転表示

    ''' <summary>
    ''' Win32 LockWindowUpdate: a handle freezes drawing of that window, and 0 releases the lock.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32.dll" (ByVal hWndLock As IntPtr) As Boolean
    Public Declare Function HideCaret Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean


    ''' <summary>
    ''' tbref is read only for font, size, location and cursor, and is then hidden. iColor picks a
    ''' palette entry and falls back to 0 outside 0 to 6.
    ''' </summary>
    Public Sub New(ByRef tbref As TextBox, Optional bDblBuf As Boolean = False, Optional iColor As Integer = 0)
        Me.bOptDblBuf = bDblBuf

        ' txtTerm is this same control, so colors set through it are the ForeColor and BackColor
        ' OnPaint uses.
        Me.txtTerm = Me
        Me.timerRefresh = New Timer

        tbref.Visible = False ' 無効とする

        'ちらつき防止
        SetDblBuf(bDblBuf)


        ' 表示設定
        Me.Font = tbref.Font
        Me.myFont = tbref.Font
        Me.Size = tbref.Size
        Me.Location = tbref.Location
        Me.Multiline = True
        Me.Enabled = True
        Me.Visible = True
        Me.Cursor = tbref.Cursor

        Me.ShortcutsEnabled = False 'cltrl C V でポップアップしないように

        'カーソル初期化
        TWETERM_Home()


        '内部データ初期化
        ReDim astr_screen(max_line)
        ' ReDim with max_line gives 24 slots for each ring.
        ReDim astr_screen_attr(max_line)
        For i As Integer = 0 To max_line
            astr_screen(i) = New StringBuilder(128)
            astr_screen_attr(i) = New StringBuilder(128)
        Next

        '属性のクリア
        global_attr = 0

        ' 表示色初期化
        ReDim colTermText(6)
        ReDim colTermBack(6)
        ' Seven palette pairs, indices 0 to 6, sharing the index numColTermText.
        colTermText(0) = Color.FromArgb(255, 64, 174)
        colTermBack(0) = Color.FromArgb(40, 0, 25)

        colTermText(1) = Color.Orange
        colTermBack(1) = Color.FromArgb(32, 32, 32)

        colTermText(2) = Color.LimeGreen
        colTermBack(2) = Color.FromArgb(32, 32, 32)

        colTermText(3) = Color.Black
        colTermBack(3) = Color.White

        colTermText(4) = Color.White
        colTermBack(4) = Color.FromArgb(40, 0, 25)

        colTermText(5) = Color.DarkRed
        colTermBack(5) = Color.OldLace

        colTermText(6) = Color.White
        colTermBack(6) = Color.MidnightBlue

        Me.numColTermText = iColor
        If Me.numColTermText < 0 Or Me.numColTermText >= Me.colTermText.Length Then Me.numColTermText = 0


        ' タイマーの設定と起動
        Me.timerRefresh.Interval = 30
        Me.timerRefresh.Start()
    End Sub

    Public Sub TWETERM_Flash()
        ' Five timer ticks, about 150 ms at the 30 ms interval.
        Me.nInvertDisp = 5 '反転表示
        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Empties every ring line without moving the cursor or end_l, so ESC[2J leaves the cursor
    ''' where it was.
    ''' </summary>
    Private Sub TWETERM_Clear()
        ' テキスト消去用
        For i As Integer = 0 To max_line
            astr_screen(i).Clear()
            astr_screen_attr(i).Clear()
        Next
        Me.bDirty = True
    End Sub

    ''' <summary>
    ''' Resetting end_l to 23 makes ring slot 0 the top row again.
    ''' </summary>
    Private Sub TWETERM_Home()
        ' カーソル位置等初期化用
        Me.cursor_c = 0
        Me.cursor_l = 0
        Me.end_l = max_line
        Me.bDirty = True

    End Sub
    Public Sub TWETERM_ClearScreen()
        TWETERM_Clear()
        TWETERM_Home()

    End Sub

    Public Sub TWETERM_ForceRefresh()
        bDirty = True
    End Sub

    Private Sub TWETERM_Refresh()
        ' 内部データを元に表示内容を updateする
        ' 画面のちらつきを抑えるため、内部で StringBufferを利用し TextAreaに一括設定するのが目的。


        If (Me.iHoldUpdateCount > 0) Then
            ' The hold count does not block rebuilds. It only forces one when it reaches zero, for
            ' example 15 ticks after a mouse-up.
            Me.iHoldUpdateCount -= 1
            If (Me.iHoldUpdateCount = 0) Then
                Me.bDirty = True
            End If
        End If

        If (Me.bDirty) Then
            Dim l As Integer = 0
            Dim sidx As Integer = 0
            Dim sb As New StringBuilder(4096)
            Dim sb_att As New StringBuilder(4096)

            ' Ring positions wrap by adding 24. With end_l = 5, i runs from -18 to 5, giving slots
            ' 6 to 23 then 0 to 5, oldest line first.
            For i As Integer = (end_l - max_line) To end_l
                Dim idx As Integer
                If i < 0 Then
                    idx = i + max_line + 1
                Else
                    idx = i
                End If
                sb.Append(astr_screen(idx))
                sb.Append(vbCrLf)
                sb_att.Append(astr_screen_attr(idx))
                sb_att.Append(vbCrLf)
                If l = cursor_l Then
                    cursor_sidx_head = sidx
                End If
                ' The 2 counts the CrLf appended after each line, so the offset matches positions
                ' in Text.
                sidx += astr_screen(idx).Length + 2
                l += 1
            Next

            Me.Text = sb.ToString()
            ' Putting the selection at the cursor moves the native caret there.
            Me.SelectionStart = cursor_sidx_head + cursor_c
            Me.textAttr = sb_att.ToString() 'Note とりあえず sbをそのまま返すバージョン


            ' The lock taken by a mouse handler is released only after the new Text is in place,
            ' so the intermediate drawing is not seen.
            If (Me.bLocked) Then
                Me.Invalidate()
                UnLockMe()
            End If

            Me.bDirty = False
        End If
    End Sub


    ''' <summary>
    ''' Scrolls by one. The slot after end_l, which held the oldest line, is cleared and becomes the
    ''' new bottom row, so no text is copied.
    ''' </summary>
    Private Sub TWETERM_NewLine()
        ' 新しい行を加える

        Me.end_l = Me.end_l + 1
        If Me.end_l > max_line Then end_l = 0

        astr_screen(end_l).Clear()
        astr_screen_attr(end_l).Clear()

        Me.cursor_c = 0
        Me.cursor_l = max_line
        Me.bDirty = True
    End Sub

    ''' <summary>
    ''' Maps the screen row to a ring slot. With end_l = 5 and cursor_l = 0, 5 - 23 + 0 = -18, plus
    ''' 24 gives slot 6.
    ''' </summary>
    Private Function CalcLineIndex()
        ' idx を計算
        Dim idx = end_l - max_line + cursor_l
        If (idx < 0) Then idx += max_line + 1
        Return idx
    End Function

    ''' <summary>
    ''' First advances the escape state machine, then handles CR, LF, overflow, backspace and ESC,
    ''' then writes printable ASCII from space to tilde at the cursor. A character used by an escape
    ''' sequence is not written, but it still passes the control-character checks below.
    ''' </summary>
    Public Sub TWETERM_AddString(ByVal c As Char)


        ' 1文字書き込む
        ' エスケープシーケンスの解釈もすることにする

        Dim bSkip As Boolean = False ' 書き込まない文字
        Static esc_tmp(10) As Char 'エスケープシーケンス
        ' In practice state 2 is entered after '[' or ';' and state 3 after a digit.
        Static esc_num_idx As Integer ' 0:出力モード1:エスケープシーケンス出現、2:色変更中 3: 色番号入力中、-1:凌ぎワーク
        ' Numbers of the current sequence in order, so ESC[1;7m gives {1, 7}.
        Static lst_esc_num As New List(Of Integer) ' 埋め込まれた数値


        bDirty = True

        ' End of Line まで来たら改行作業
        ', エスケープシークエンスの処理
        If esc_num_idx > 0 Then
            ' 2文字のモード

            If esc_num_idx = 1 Then
                ' Any other character after ESC ends the sequence and is dropped.
                If (c = "["c) Then
                    esc_tmp(esc_num_idx) = c
                    esc_num_idx += 1
                    lst_esc_num.Clear()
                Else
                    esc_num_idx = 0
                End If
            ElseIf esc_num_idx = 2 Then
                If (c >= "0"c And c <= "9"c) Then
                    esc_tmp(esc_num_idx) = c
                    esc_num_idx += 1

                    ' Starts a new number. esc_tmp(2) keeps only this first digit, which the J and
                    ' G commands later inspect.
                    lst_esc_num.Add(Asc(c) - Asc("0"c))
                ElseIf c = "A"c Then
                    'カーソルを上に移動
                    cursor_l -= 1
                    If cursor_l < 0 Then cursor_l = 0
                    esc_num_idx = 0
                ElseIf c = "H"c Then
                    ' Only the cursor goes home: end_l stays, so a scrolled screen keeps its row
                    ' order.
                    cursor_c = 0
                    cursor_l = 0
                    esc_num_idx = 0

                ElseIf c = "G"c Then
                    cursor_c = 0
                    esc_num_idx = 0
                Else
                    ' 1文字モードのシーケンス
                    esc_num_idx = 0
                End If

            ElseIf esc_num_idx = 3 Then
                ' 3 文字以上のシーケンス
                Dim last_command_c As Char = esc_tmp(esc_num_idx - 1)

                If (c >= "0"c And c <= "9"c) Then
                    If (lst_esc_num.Count > 0) Then
                        ' Extends the current number, so "12" gives 12; the state stays 3 for the
                        ' ";" or command that follows.
                        lst_esc_num(lst_esc_num.Count - 1) = lst_esc_num(lst_esc_num.Count - 1) * 10 + Asc(c) - Asc("0"c)
                    End If
                ElseIf c = ";"c Then
                    ' Returning to state 2 makes the next digit start a new list entry.
                    esc_num_idx = 2
                ElseIf c = "m"c Then
                    ' Applied in list order, so ESC[7;0m ends with no attributes while ESC[0;7m
                    ' ends reversed.
                    For i As Integer = 0 To lst_esc_num.Count - 1
                        If lst_esc_num(i) = 0 Then
                            global_attr = 0 '属性のクリア
                        ElseIf lst_esc_num(i) = 1 Then
                            global_attr = global_attr Or ATTR_BOLD_MASK 'ボールド設定
                        ElseIf lst_esc_num(i) = 7 Then
                            global_attr = global_attr Or ATTR_REVERSE_MASK
                        End If
                        esc_num_idx = 0
                    Next

                ElseIf c = "J"c And last_command_c = "2"c Then
                    ' 画面クリア
                    TWETERM_Clear()
                    esc_num_idx = 0 ' 終端

                ElseIf c = "G"c And (last_command_c >= "1"c And last_command_c <= "9"c) Then
                    ' カーソル移動
                    cursor_c = Asc(last_command_c) - Asc("0"c) - 1
                    esc_num_idx = 0

                Else
                    ' 未入力 (fin of esc)
                    esc_num_idx = 0
                End If
            End If
            bSkip = True
        End If

        If (c = vbCr) Then
            Me.cursor_c = 0
            bSkip = True

        ElseIf (c = vbLf) Or (Me.cursor_c >= max_col) Then
            'オーバーフローの動作は改行 &省略しない
            ' 改行コード処理
            If (Me.cursor_c >= max_col) Then
                ' 改行マーク処理
                Dim idxMark As Integer = CalcLineIndex()
                Me.astr_screen(idxMark).Append("\"c)
                Me.astr_screen_attr(idxMark).Append(Chr(32 + Me.global_attr))
            End If

            Me.cursor_c = 0
            Me.cursor_l += 1

            ' Past the bottom row the screen scrolls: the cursor stays on row 23 and
            ' TWETERM_NewLine recycles the oldest slot.
            If Me.cursor_l > max_line Then
                Me.cursor_l = max_line
                TWETERM_NewLine()
            End If

            If (c = vbLf) Then
                bSkip = True
            End If

        ElseIf c = vbBack Then

            ''バックスペース対応
            Me.cursor_c -= 1
            If cursor_c < 0 Then
                Me.cursor_c = 0
            End If
            Me.Invalidate()
            bSkip = True

        ElseIf (AscW(c) = 27) Then
            '''エスケープシーケンス待機　(ESC code)
            esc_tmp(0) = Chr(&H1B)
            esc_num_idx = 1 ' 処理対象インジケータ
            bSkip = True

        End If

        Dim idx As Integer = CalcLineIndex()

        If (Not bSkip And c >= " "c And c <= "~"c) Then
            ' 書き込む
            While (Me.astr_screen(idx).Length <= Me.cursor_c)
                Me.astr_screen(idx).Append(" "c)
                Me.astr_screen_attr(idx).Append(Chr(32 + Me.global_attr))
            End While

            Me.astr_screen(idx)(Me.cursor_c) = c
            Me.astr_screen_attr(idx)(Me.cursor_c) = Chr(32 + Me.global_attr)
            Me.cursor_c += 1

        End If

        Return
    End Sub

    ''' <summary>
    ''' Each character goes through Asc then Chr, and '.' is written if that throws. With bLn,
    ''' vbCrLf is passed as a String, so this overload runs again and feeds CR then LF.
    ''' </summary>
    Public Sub TWETERM_AddString(ByVal str As String, Optional bLn As Boolean = False)
        ' 文字列を書き込む

        For i As Integer = 1 To str.Length
            Dim s As String = Mid(str, i, 1)
            Dim c As Char
            Try
                c = Chr(Asc(s))
            Catch ex As Exception
                c = "."c
            End Try

            TWETERM_AddString(c)
        Next

        If (bLn) Then ' 引数により「行わない」設定があるので。
            TWETERM_AddString(vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Each tick rebuilds Text if needed, counts the flash down and invalidates, so OnPaint runs
    ''' roughly every 30 ms.
    ''' </summary>
    Private Sub timerRefresh_Tick(sender As Object, e As EventArgs) Handles timerRefresh.Tick
        ' タイマーリフレッシュ

        Me.timerRefresh.Start()


        ' 表示更新実施
        Call TWETERM_Refresh()


        If Me.nInvertDisp > 0 Then
            Me.nInvertDisp -= 1
        End If

        Me.Invalidate()

    End Sub


    Public Sub SetColorInactive()
        ' The comparison keeps an unchanged color from marking the screen dirty.
        If (Me.txtTerm.ForeColor <> SystemColors.MenuText Or Me.txtTerm.BackColor <> SystemColors.Menu) Then
            Me.txtTerm.ForeColor = SystemColors.MenuText
            Me.txtTerm.BackColor = SystemColors.Menu

            Me.bDirty = True
        End If
    End Sub


    Public Sub SetColorActive()
        If (Me.txtTerm.ForeColor <> Me.colTermText(Me.numColTermText) Or Me.txtTerm.BackColor <> Me.colTermBack(Me.numColTermText)) Then
            Me.txtTerm.ForeColor = Me.colTermText(Me.numColTermText)
            Me.txtTerm.BackColor = Me.colTermBack(Me.numColTermText)
            Me.bDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Cycles the index 0 to 6 and back to 0. The colors change only when SetColorActive is next
    ''' called.
    ''' </summary>
    Public Sub ChangeColorActive()
        Me.numColTermText += 1
        If Me.numColTermText >= Me.colTermText.Length Then
            Me.numColTermText = 0
        End If

        Me.bDirty = True
    End Sub


    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim c As Char
        ' OnPaint draws only with UserPaint on; otherwise the TextBox paints its own Text.
        If (Me.bOptDblBuf) Then
            Dim x As Integer
            Dim y As Integer
            Dim i As Integer

            Dim h As Integer = Me.Font.Height

            Dim size As Size = TextRenderer.MeasureText("ABCDEFGH", Me.Font)
            ' Cell width is the rounded average width of eight letters, which assumes a
            ' fixed-pitch font.
            Dim unit_w As Double = Int(size.Width / 8 + 0.5)


            Dim pt As Point
            x = 0
            y = 0
            i = 0
            pt.X = 0
            pt.Y = 0
            c = " "c
            Do While (i < Me.txtTerm.Text.Length)
                Dim cc As Char = Me.txtTerm.Text.Chars(i)

                Dim attr As Integer = Asc(Me.textAttr.Chars(i))
                ' Subtracting 32 recovers the bits stored as Chr(32 + bits); anything below 32
                ' counts as no attributes.
                If (attr >= 32) Then attr -= 32 Else attr = 0
                If (cc = vbCr) Then
                    x = 0
                    y += 1
                    ' Skips the LF after each CR, so with the loop's own step the pair moves i by
                    ' two.
                    i += 1
                Else
                    pt.X = CInt(x * unit_w)
                    pt.Y = CInt(y * h)

                    Dim bCursor As Boolean = False
                    ' The cursor cell is drawn inverted as a block, and its character is kept in
                    ' c.
                    If (Me.cursor_c = x And Me.cursor_l = y) Then
                        c = cc
                        bCursor = True
                    End If

                    Dim bInv As Boolean = False
                    If ((attr And ATTR_REVERSE_MASK) Or bCursor) Then
                        bInv = True
                    End If

                    If (Me.nInvertDisp > 0) Then '反転表示
                        bInv = Not bInv
                    End If

                    If bInv Then
                        System.Windows.Forms.TextRenderer.DrawText(e.Graphics, cc.ToString(), Me.Font, pt, Me.BackColor, Me.ForeColor)
                    Else
                        System.Windows.Forms.TextRenderer.DrawText(e.Graphics, cc.ToString(), Me.Font, pt, Me.ForeColor)
                    End If

                    x += 1
                End If
                i += 1
            Loop
            pt.X = CInt(Me.cursor_c * unit_w)
            pt.Y = CInt(Me.cursor_l * h)

            ' Redraws the cursor cell so it shows even past the end of its row's text. In that
            ' case no cell matched and c is still the space set before the loop.
            System.Windows.Forms.TextRenderer.DrawText(e.Graphics, c.ToString(), Me.Font, pt, Me.BackColor, Me.ForeColor)


            ' Hides the native caret that SelectionStart would otherwise show.
            HideCaret(Me.Handle)
        End If

    End Sub



    Private Sub ClsTWETermDblBuff_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If Me.bOptDblBuf Then
            Me.SelectionLength = 0 'テキスト選択をさせない
        End If
    End Sub

    Private Sub ClsTWETermDblBuff_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        '押された瞬間
        If Me.bOptDblBuf Then
            LockMe()
            ' A forced rebuild releases the lock at the latest after 60 ticks, about 1.8 s.
            Me.iHoldUpdateCount = 60
            Me.SelectionLength = 0 'テキスト選択をさせない
        End If
    End Sub

    Private Sub ClsTWETermDblBuff_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If Me.bOptDblBuf Then
            LockMe()
            Me.SelectionLength = 0
            Me.iHoldUpdateCount = 15
        End If
    End Sub

    Private Sub ClsTWETermDblBuff_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick
        If Me.bOptDblBuf Then
            LockMe()
            Me.SelectionLength = 0 'テキスト選択をさせない
        End If
    End Sub

    Private Sub ClsTWETermDblBuff_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        If Me.bOptDblBuf Then
            LockMe()
            Me.iHoldUpdateCount = 15
            MyBase.Select() ' carrot のみ移動
        End If
    End Sub

    Private Sub ClsTWETermDblBuff_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        If Me.bOptDblBuf Then
            LockMe()
            Me.SelectionLength = 0 'テキスト選択をさせない
        End If
    End Sub


    Private Sub LockMe()
        ' Only one window can be locked at a time, so any existing lock is released before locking
        ' this handle.
        If Me.bLocked Then LockWindowUpdate(0)
        LockWindowUpdate(Handle)
        Me.bLocked = True
    End Sub

    Private Sub UnLockMe()
        If Me.bLocked Then
            LockWindowUpdate(0)
        End If
        Me.bLocked = False
    End Sub

    Private Sub SetDblBuf(ByVal bOpt As Boolean)
        Me.bOptDblBuf = bOpt

        ' All three styles follow the flag together, which decides whether OnPaint or the TextBox
        ' draws the text.
        Me.SetStyle(ControlStyles.DoubleBuffer, Me.bOptDblBuf)
        Me.SetStyle(ControlStyles.UserPaint, Me.bOptDblBuf)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, Me.bOptDblBuf)

    End Sub
End Class
