' Drives FootyCtrl on a real Form through the stand-in for Footy.dll (stubs/footy). FootyCtrl's
' table of ids is shared by all instances, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a fresh instance for each test and calls Dispose after it, so every test starts
''' with a new Host form and a new editor Ed.
''' </summary>
Public Class FootyCtrlTests
    Implements IDisposable

    ' What a person does at the editor's window, played by the stand-in.
    Private Declare Function StubRightClick Lib "Footy.dll" (ByVal id As Integer) As Integer
    Private Declare Function StubMouseMove Lib "Footy.dll" (ByVal id As Integer, ByVal status As Integer) As Integer
    ''' <summary>
    ''' Sets the font that the next FontDialog call will report as chosen.
    ''' </summary>
    Private Declare Function StubPickFont Lib "Footy.dll" (ByVal name As String, ByVal point As Integer) As Integer

    Private ReadOnly Host As New Form()
    ''' <summary>
    ''' The editor fills the client area of Host, 200 by 100 at the origin, so tests that add
    ''' editors place them below it.
    ''' </summary>
    Private ReadOnly Ed As New FootyCtrl(Host, 0, 0, 200, 100)

    Public Sub Dispose() Implements IDisposable.Dispose
        Ed.Dispose()
        Host.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the private m_nID field by reflection, because the Stub functions address an editor by
    ''' that id and FootyCtrl does not expose it.
    ''' </summary>
    Private Shared Function IdOf(ByVal editor As FootyCtrl) As Integer
        Return GetType(FootyCtrl).GetField("m_nID", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(editor)
    End Function

    <Fact>
    Public Sub TextIsKeptAndCountedInBytes()
        Ed.Text = "añb" & vbCrLf
        Assert.Equal("añb" & vbCrLf, Ed.Text)
        ' Six rather than the five characters, so ñ counts as two bytes and CR LF as two.
        Assert.Equal(6, Ed.TextLength)
    End Sub

    <Fact>
    Public Sub LinesSplitAtEachKindOfBreak()
        Ed.Text = "one" & vbCrLf & "two" & vbCr & "three" & vbLf
        ' CR LF, lone CR and lone LF each end a line, and the trailing LF opens a fourth, empty
        ' line, index 3.
        Assert.Equal(4, Ed.Lines)
        Assert.Equal("three", Ed(2))
        Assert.Equal(5, Ed.LineLength(2))
        Assert.Equal("", Ed.LineData(3))
    End Sub

    <Fact>
    Public Sub SelectionReadsAndReplacesText()
        Ed.Text = "hello world"
        Ed.SelStart = 6
        Ed.SelEnd = 11
        ' The selection runs from 6 up to, not including, 11, so its length is 11 - 6 = 5 and it
        ' covers "world".
        Assert.Equal(5, Ed.SelLength)
        Assert.Equal("world", Ed.SelText)
        Ed.SelText = "there"
        Assert.Equal("hello there", Ed.Text)
        Assert.True(Ed.SelectAll())
        Assert.Equal(0, Ed.SelStart)
        ' The replacement leaves "hello there", still 11 characters, so SelectAll spans 0 to 11.
        Assert.Equal(11, Ed.SelEnd)
    End Sub

    <Fact>
    Public Sub CaretMovesByLineAndPosition()
        Ed.Text = "ab" & vbLf & "cdef"
        Ed.CaretLine = 1
        Ed.CaretPos = 3
        Assert.Equal(1, Ed.CaretLine)
        Assert.Equal(3, Ed.CaretPos)
    End Sub

    <Fact>
    Public Sub ClipboardCarriesTextToAnotherEditor()
        Dim other As New FootyCtrl(Host, 0, 100, 200, 100)
        Try
            Ed.Text = "copy cut"
            ' With nothing selected Copy reports failure.
            Assert.False(Ed.Copy())
            Ed.SelStart = 0
            Ed.SelEnd = 4
            Assert.True(Ed.Copy())
            other.Text = "[]"
            other.CaretPos = 1
            ' Pasting at caret 1, between the brackets, gives "[copy]".
            Assert.True(other.Paste())
            Assert.Equal("[copy]", other.Text)
            Ed.SelStart = 4
            Ed.SelEnd = 8
            Assert.True(Ed.Cut())
            Assert.Equal("copy", Ed.Text)
            other.SelectAll()
            ' The whole text is selected first, so the paste replaces "[copy]" instead of
            ' inserting into it.
            other.Paste()
            Assert.Equal(" cut", other.Text)
        Finally
            other.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub UndoAndRedoStepThroughChanges()
        Ed.Text = "first"
        Ed.Text = "second"
        Assert.True(Ed.Undo())
        Assert.Equal("first", Ed.Text)
        Assert.True(Ed.Redo())
        Assert.Equal("second", Ed.Text)
        ' After one redo there is nothing left to redo.
        Assert.False(Ed.Redo())
    End Sub

    <Fact>
    Public Sub IndentAndUnindentTheSelectedLines()
        Ed.Text = "a" & vbLf & "b" & vbLf & "c"
        Ed.SelStart = 0
        Ed.SelEnd = 3
        Assert.True(Ed.Indent())
        Assert.Equal(vbTab & "a" & vbLf & vbTab & "b" & vbLf & "c", Ed.Text)
        Assert.True(Ed.Unindent())
        Assert.Equal("a" & vbLf & "b" & vbLf & "c", Ed.Text)
    End Sub

    <Fact>
    Public Sub ReadOnlyEditorRefusesEdits()
        Ed.Text = "keep"
        Ed.SelectAll()
        ' The copy succeeds while the editor is writable.
        Assert.True(Ed.Copy())
        Ed.Writable = False
        Assert.False(Ed.Cut())
        Assert.False(Ed.Paste())
        Assert.False(Ed.Undo())
        Assert.False(Ed.Indent())
        ' Writing SelText on a read-only editor is ignored without an error, as the next line
        ' checks.
        Ed.SelText = "lost"
        Assert.Equal("keep", Ed.Text)
        Ed.Writable = True
        Assert.True(Ed.Cut())
        Assert.Equal("", Ed.Text)
    End Sub

    <Fact>
    Public Sub LineMarksStayOnTheirLine()
        Ed.Text = "a" & vbLf & "b"
        Ed.LineMark(1) = FootyCtrl.LineMarkType.F_MARK_RB
        Assert.Equal(FootyCtrl.LineMarkType.F_MARK_RB, Ed.LineMark(1))
        Assert.Equal(FootyCtrl.LineMarkType.F_MARK_NONE, Ed.LineMark(0))
    End Sub

    <Fact>
    Public Sub RendererAndWindowCallsSucceed()
        Assert.True(Ed.SetHighlight("word", True))
        Assert.True(Ed.AddEmphasis("if", "", FootyCtrl.EmpType.EMP_WORD, Drawing.Color.Blue, 0, 0))
        Assert.True(Ed.ResetEmphasis())
        Assert.True(Ed.SetLapel(True, FootyCtrl.JpnType.F_JPN_NORMAL))
        Assert.True(Ed.Move(10, 10, 300, 200))
        Assert.True(Ed.SetFocus())
        Assert.True(Ed.Refresh())
    End Sub

    <Fact>
    Public Sub FontSizeKeepsTheNameAndSetsTheHeight()
        Dim name As String = Ed.FontName
        Ed.FontSize = 14
        Ed.FontSize = 16
        Assert.Equal(name, Ed.FontName)
        ' The height follows the last size set, 16, not the earlier 14.
        Assert.Equal(21, Ed.GetMetrics(FootyCtrl.GetMetType.F_GM_FONTHEIGHT))
    End Sub

    <Fact>
    Public Sub FontDialogTakesThePickOrCancels()
        StubPickFont("Serif", 9)
        Assert.True(Ed.FontDialog())
        Assert.Equal("Serif", Ed.FontName)
        Assert.Equal(9, Ed.FontSize)
        Assert.Equal(12, Ed.GetMetrics(FootyCtrl.GetMetType.F_GM_FONTHEIGHT))
        ' No pick has been set since the last dialog, so this call cancels and the size stays 9.
        Assert.False(Ed.FontDialog())
        Assert.Equal(9, Ed.FontSize)
    End Sub

    <Fact>
    Public Sub MetricsAreSetAndRead()
        Ed.Text = "   y"
        ' A single SetText leaves one step to undo.
        Assert.Equal(1, Ed.GetMetrics(FootyCtrl.GetMetType.F_GM_UNDOREM))
        Assert.True(Ed.SetMetrics(FootyCtrl.SetMetType.F_SM_TAB, 2))
        ' With the tab width at 2, unindenting removes two of the three leading spaces.
        Assert.True(Ed.Unindent())
        Assert.Equal(" y", Ed.Text)
    End Sub

    <Fact>
    Public Sub EventsReportTheirCauseAfterAGarbageCollection()
        Dim changes As New List(Of FootyCtrl.ChangeStatus)
        Dim carets As New List(Of FootyCtrl.CaretMoveStatus)
        Dim selections As Integer = 0
        Dim inserts As New List(Of Integer)
        Dim moves As New List(Of FootyCtrl.MouseMoveStatus)
        AddHandler Ed.TextChanged, Sub(s) changes.Add(s)
        AddHandler Ed.CaretMove, Sub(s) carets.Add(s)
        AddHandler Ed.SelectChanged, Sub() selections += 1
        AddHandler Ed.InsertChanged, Sub(s) inserts.Add(s)
        AddHandler Ed.MouseMove, Sub(s) moves.Add(s)
        ' Forcing a collection before any event fires means the handlers must still be reached
        ' after it.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Ed.Text = "abc"
        Ed.SelectAll()
        Ed.SelText = "d"
        Ed.Undo()
        Ed.SetMetrics(FootyCtrl.SetMetType.F_SM_INSERTMODE, 2)
        StubMouseMove(IdOf(Ed), FootyCtrl.MouseMoveStatus.FEMM_ON_URL)

        ' SelectAll changes the selection but not the text, so it adds no TextChanged entry. Only
        ' SetText, SelText and Undo are reported, in that order.
        Assert.Equal(New FootyCtrl.ChangeStatus() {FootyCtrl.ChangeStatus.FECH_SETTEXT, FootyCtrl.ChangeStatus.FECH_SETSEL, FootyCtrl.ChangeStatus.FECH_UNDO}, changes.ToArray())
        Assert.Contains(FootyCtrl.CaretMoveStatus.FECM_COMMAND, carets)
        ' The other actions here raise SelectChanged twice in all.
        Assert.Equal(2, selections)
        Assert.Equal({1}, inserts)
        Assert.Equal(New FootyCtrl.MouseMoveStatus() {FootyCtrl.MouseMoveStatus.FEMM_ON_URL}, moves.ToArray())
    End Sub

    <Fact>
    Public Sub RightClickShowsTheContextMenuWhenOneIsSet()
        ' With no ContextMenu set, the right click returns -1.
        Assert.Equal(-1, StubRightClick(IdOf(Ed)))
        Dim shown As Integer = 0
        Dim menu As New ContextMenu()
        menu.MenuItems.Add("Copy")
        ' The menu is modal and shows at the cursor: a click on its item closes it.
        AddHandler menu.Popup, Sub()
                                   shown += 1
                                   Dim p As Drawing.Point = Cursor.Position
                                   ' The popup blocks until it closes, so the handler starts a
                                   ' separate xdotool process that clicks 10 pixels right of and
                                   ' below the cursor after half a second.
                                   Process.Start("xdotool", String.Format("sleep 0.5 mousemove {0} {1} click 1", p.X + 10, p.Y + 10))
                               End Sub
        Ed.ContextMenu = menu
        StubRightClick(IdOf(Ed))
        Assert.Equal(1, shown)
    End Sub

    <Fact>
    Public Sub EditorsKeepTheirOwnTexts()
        Dim second As New FootyCtrl(Host, 0, 100, 200, 100)
        Dim third As New FootyCtrl(Host, 0, 200, 200, 100)
        Ed.Text = "one"
        second.Text = "two"
        third.Text = "three"
        second.Dispose()
        ' This editor is made after second is disposed and takes its place on the form. The checks
        ' confirm that the other editors keep their texts.
        Dim fourth As New FootyCtrl(Host, 0, 100, 200, 100)
        fourth.Text = "four"
        Assert.Equal("one", Ed.Text)
        Assert.Equal("three", third.Text)
        Assert.Equal("four", fourth.Text)
        third.Dispose()
        fourth.Dispose()
    End Sub

    <Fact>
    Public Sub DisposedEditorAnswersWithErrors()
        Ed.Dispose()
        ' After Dispose, SelLength gives -1, SelText gives an empty string and the Boolean calls
        ' give False.
        Assert.Equal(-1, Ed.SelLength)
        Assert.Equal("", Ed.SelText)
        Assert.False(Ed.SetMetrics(FootyCtrl.SetMetType.F_SM_TAB, 2))
        Assert.False(Ed.Copy())
        Assert.False(Ed.SelectAll())
        Assert.False(Ed.SetFocus())
        Assert.False(Ed.SetHighlight("word", False))
    End Sub
End Class
