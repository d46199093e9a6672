''' <summary>
''' The terminal through clsComPort's FTDI calls and ClsTWETermDblBuff, then the rules of the
''' terminal screen.
''' </summary>
Public Class TerminalTests

    Private Const ESC As String = ChrW(27)

    Private Function NewTerm() As ClsTWETermDblBuff
        Return New ClsTWETermDblBuff(New TextBox(), True, 0)
    End Function

    ' The row shown at line l (0 is the top one).
    Friend Shared Function Row(ByVal term As ClsTWETermDblBuff, ByVal l As Integer) As String
        ' The screen is a ring of 24 rows with end_l as the last buffer row, so display row 0 is
        ' buffer row end_l + 1; for example, with end_l 1 the top row is buffer row 2.
        Return term.astr_screen((term.end_l + 1 + l) Mod 24).ToString()
    End Function

    <Fact>
    Public Sub TerminalShowsWhatTheModuleSends()
        Dim serObject As New clsComPort
        Dim term As ClsTWETermDblBuff = NewTerm()

        ' (False, True) opens the FTDI terminal rather than the boot loader.
        Assert.True(serObject.resetLiteR(ProtocolTests.ModuleEntry(serObject), False, True))
        Assert.True(serObject.TWEFT_isOpen())
        serObject.TWEFT_setBaud(115200)
        term.TWETERM_AddString(serObject.TWEFT_readString())
        serObject.TWEFT_writeString("hello")
        serObject.TWEFT_writeChar("!"c)
        term.TWETERM_AddString(serObject.TWEFT_readString())
        ' A read with nothing pending gives the empty string.
        Assert.Equal("", serObject.TWEFT_readString())
        serObject.TWEFT_Close()
        Assert.False(serObject.TWEFT_isOpen())

        Assert.Equal("!INF stand-in module: application started", Row(term, 1))
        Assert.Equal("hello!", Row(term, 2))
    End Sub

    <Fact>
    Public Sub EscapeSequencesSetAttributesClearAndMoveTheCursor()
        Dim term As ClsTWETermDblBuff = NewTerm()

        term.TWETERM_AddString("A" & ESC & "[1;7mB" & ESC & "[0mC" & ESC & "[5Gx")
        Assert.Equal("ABC x", Row(term, 0))
        ' Attributes are stored per column as Chr(32 + flags): the 1;7 under 'B' gives offset 3,
        ' the columns around it offset 0, and ESC[5G (1-based) left index 3 blank.
        Assert.Equal(" "c & Chr(32 + 3) & "   ", term.astr_screen_attr(0).ToString())

        term.TWETERM_AddString(vbLf & ESC & "[Ay")
        ' The LF here also returns to column 0, since 'y' lands on the first column after ESC[A
        ' moves back up one row.
        Assert.Equal("yBC x", Row(term, 0))
        term.TWETERM_AddString(ESC & "[3G" & ESC & "[Hz")
        ' ESC[H homes to row 0, column 0, overriding the ESC[3G just before it.
        Assert.Equal("zBC x", Row(term, 0))

        term.TWETERM_AddString(ESC & "[2J")
        Assert.Equal("", Row(term, 0))

        ' A two-digit colour code keeps the bold of the same sequence.
        term.TWETERM_AddString(ESC & "[H" & ESC & "[1;33mD")
        Assert.Equal(Chr(32 + 2).ToString(), term.astr_screen_attr(0).ToString())
    End Sub

    <Fact>
    Public Sub LongLinesWrapWithAMarkAndBackspaceMovesBack()
        Dim term As ClsTWETermDblBuff = NewTerm()

        term.TWETERM_AddString(New String("a"c, 80))
        ' Column 80 holds '\' as the wrap mark, so the 80th 'a' moves to the next row.
        Assert.Equal(New String("a"c, 79) & "\", Row(term, 0))
        Assert.Equal(80, term.astr_screen_attr(0).Length)
        Assert.Equal("a", Row(term, 1))

        term.TWETERM_AddString("bc" & vbBack & "d")
        ' Backspace moves back one column without erasing, so 'd' overwrites 'c'.
        Assert.Equal("abd", Row(term, 1))
    End Sub

    <Fact>
    Public Sub BottomRowScrollsTheScreenUp()
        Dim term As ClsTWETermDblBuff = NewTerm()

        ' Twenty-five lines, each ending in a line break (the True argument), need 26 rows, so the
        ' screen scrolls twice: L0 and L1 leave, L24 sits on row 22 and the cursor on the empty
        ' row 23.
        For i As Integer = 0 To 24
            term.TWETERM_AddString("L" & i, True)
        Next
        Assert.Equal("L2", Row(term, 0))
        Assert.Equal("L24", Row(term, 22))
        Assert.Equal("", Row(term, 23))
        Assert.Equal(23, term.cursor_l)

        ' Home moves the cursor to the top row and keeps the rows in their order.
        term.TWETERM_AddString(ESC & "[Hz")
        ' Only the first character of row 0 changes: 'z' over "L2" gives "z2".
        Assert.Equal("z2", Row(term, 0))
        Assert.Equal("L24", Row(term, 22))
    End Sub

End Class
