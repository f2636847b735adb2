Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports C1.Win.C1FlexGrid
Imports DymolaLogParser
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the parser's main form through its real UI in xUnit tests. Each test gets a new shown
''' form under the invariant culture, loads log text by clicking Load Log File and filling in the
''' Open dialog, then reads the grids, the ViewData window and the variables message box. Those
''' windows are modal and block the test thread, so WhenShown starts a Windows Forms timer before
''' the blocking call; its Tick runs inside the modal message loop, finds the window in
''' Application.OpenForms and drives it until the call returns. Parallel runs are turned off for the
''' assembly because tests change the thread culture and search the process-wide list of open forms.
''' Grid contents are compared as "|"-joined rows from RowsOf, which skips caption row 0.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As Form1

    Public Sub New()
        ' Set again for every test because one test switches to de-DE, and expected texts such as
        ' "1,234.568" assume invariant separators.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        form = New Form1
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing removes the form from Application.OpenForms, so the next test's searches
        ' cannot find it.
        form.Dispose()
    End Sub

    ' Runs act on the first open form that fits, once it is shown by a modal call made after this.
    ' Returns the polling timer, which stops itself when it finds the form.
    Private Shared Function WhenShown(ByVal fits As Func(Of Form, Boolean), ByVal act As Action(Of Form)) As Timer
        ' A Windows Forms timer ticks on the UI thread's message loop, which a modal window keeps
        ' pumping, so it can fire while ShowDialog blocks the test.
        Dim poll As New Timer With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  Dim found As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(fits)
                                  If found IsNot Nothing Then
                                      ' Disposed before act runs, so the messages that act pumps
                                      ' cannot fire another tick and drive the same window twice.
                                      poll.Dispose()
                                      act(found)
                                  End If
                              End Sub
        poll.Start()
        Return poll
    End Function

    ' Loads the lines as a user does: Load Log File, then the file's path in the Open dialog.
    Private Sub LoadLog(ByVal ParamArray lines() As String)
        ' GetTempFileName creates an empty file; renaming it gives a path ending in .txt and
        ' leaves no extra file behind.
        Dim logFile As String = Path.GetTempFileName()
        File.Move(logFile, logFile & ".txt")
        logFile &= ".txt"
        File.WriteAllLines(logFile, lines)
        ' Registered before the click because PerformClick does not return until the dialog has
        ' closed.
        WhenShown(Function(f) f.Text = "Open",
                  Sub(dialog)
                      ' The file-name field is taken to be the dialog's only combo box with the
                      ' DropDown style.
                      dialog.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = logFile
                      dialog.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                  End Sub)
        form.Button1.PerformClick()
        ' By the time the click returns, the form has already read the file.
        File.Delete(logFile)
    End Sub

    Private Shared Sub DoubleClickCell(ByVal grid As C1FlexGrid, ByVal row As Integer, ByVal col As Integer)
        ' The stub grid is a DataGridView whose rows start below caption row 0, so grid row r is
        ' view row r - 1.
        Dim view As DataGridView = grid
        view.CurrentCell = view.Rows(row - 1).Cells(col)
        ' OnDoubleClick is protected, so it is called by reflection to raise DoubleClick with
        ' CurrentCell already set, as a user's double-click would.
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {EventArgs.Empty})
    End Sub

    ' The text of the message box that the double-click opens, or Nothing when none opens.
    Private Shared Function MessageOf(ByVal grid As C1FlexGrid, ByVal row As Integer, ByVal col As Integer) As String
        Dim shown As String = Nothing
        Dim poll As Timer = WhenShown(Function(f) f.Text = "Iteration variables",
                                      Sub(box)
                                          ' The box keeps its text in a private field, which is
                                          ' read by reflection; closing the box lets the
                                          ' double-click call return.
                                          shown = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                          box.Close()
                                      End Sub)
        DoubleClickCell(grid, row, col)
        ' When no box opened, the timer must not outlive this call and catch a later one.
        poll.Dispose()
        Return shown
    End Function

    ' The rows of ViewData that a double-click on the event in the Event Summary row opens.
    Private Function TimesShownFor(ByVal row As Integer) As String()()
        Dim shown As String()() = Nothing
        WhenShown(Function(f) TypeOf f Is ViewData,
                  Sub(view)
                      Dim data As C1FlexGrid = CType(view, ViewData).Data
                      ' Copies every row, six cells each, before the window is closed. Cells with
                      ' no value stay Nothing.
                      shown = Enumerable.Range(0, data.Rows.Count).Select(
                          Function(r) Enumerable.Range(0, 6).Select(Function(c) CStr(data(r, c))).ToArray()).ToArray()
                      CType(view, ViewData).Button1.PerformClick()
                  End Sub)
        DoubleClickCell(form.C1FlexGrid1, row, 0)
        ' Stays Nothing when no ViewData window opened.
        Return shown
    End Function

    Private Shared Function RowsOf(ByVal grid As C1FlexGrid) As String()
        ' Starts at 1 to skip the caption row; a Nothing cell joins as an empty string.
        Return Enumerable.Range(1, grid.Rows.Count - 1).Select(
            Function(r) String.Join("|", Enumerable.Range(0, grid.Cols.Count).Select(Function(c) CStr(grid(r, c))))).ToArray()
    End Function

    ''' <summary>
    ''' Traced by the load test: "time &gt;= 1" takes the time 2 from the following event line.
    ''' switch.on has two times, 0.0002 and 3.5. System 7 solved at Time = 0 lists pump.flow and
    ''' tank.level, dropping the two lines after its header and the "Acc." line. System 9 at 4.25
    ''' lists valve.dp.
    ''' </summary>
    Private Shared ReadOnly Sample() As String = {
        "Expression time >= 1 became true",
        "during event at Time : 2",
        "  Variable switch.on became true at time 0.0002",
        "  Variable switch.on became true at time 3.5",
        "Solving nonlinear system = 7",
        " solved iteratively at Time = 0",
        " first",
        " second",
        "  pump.flow = 1.5",
        "  Acc. number of iterations = 4",
        "  tank.level = 2",
        "Residual: 1e-10",
        "Solving nonlinear system = 9",
        " solved iteratively at Time = 4.25",
        " first",
        " second",
        "  valve.dp = 0.3",
        "Residual: 1e-12"}

    <Fact>
    Public Sub StartShowsTitleIconButtonTabsAndCaptions()
        Assert.Equal("Dymosim Log File Parser", form.Text)
        Assert.NotNull(form.Icon)
        Assert.Equal("Load Log File", form.Button1.Text)
        Assert.Equal({"Log File", "Event Summary", "Events at t<0.001s", "Non-Linear solutions", "Non-Linear solutions at t=0"},
                     form.TabControl1.TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray())
        For Each grid As C1FlexGrid In {form.C1FlexGrid1, form.viewEvents_x0}
            Assert.Equal({"Event", "Occured"}, {CStr(grid(0, 0)), CStr(grid(0, 1))})
        Next
        For Each grid As C1FlexGrid In {form.nlView, form.nlView_x0}
            Assert.Equal({"System Number", "Number of iterations", "Variables"}, {CStr(grid(0, 0)), CStr(grid(0, 1)), CStr(grid(0, 2))})
        Next
    End Sub

    <Fact>
    Public Sub LoadShowsLinesAndFillsEveryGridAndAnEmptyFileClearsThem()
        LoadLog(Sample)

        Assert.Equal(Sample, form.RichTextBox1.Lines)
        Assert.Equal({"time >= 1|1", "switch.on became true|2"}, RowsOf(form.C1FlexGrid1))
        ' switch.on also appears here because one of its times is below 0.001 s, and the count
        ' still covers both times.
        Assert.Equal({"switch.on became true|2"}, RowsOf(form.viewEvents_x0))
        ' A variable's text is its line up to the "=", with the trailing space kept; a system's
        ' lines are joined with new lines.
        Assert.Equal({"9|1|  valve.dp "}, RowsOf(form.nlView))
        Assert.Equal({"7|1|  pump.flow " & vbNewLine & "  tank.level "}, RowsOf(form.nlView_x0))

        ' Loading an empty file must clear every grid and the text box.
        LoadLog()

        Assert.Empty(form.RichTextBox1.Lines)
        For Each grid As C1FlexGrid In {form.C1FlexGrid1, form.viewEvents_x0, form.nlView, form.nlView_x0}
            Assert.Empty(RowsOf(grid))
        Next
    End Sub

    <Fact>
    Public Sub DoubleClickOnAnEventShowsItsTimesSixARow()
        LoadLog("  Variable x became true at time 0.0004", "  Variable x became true at time 1234.5678",
                "  Variable x became true at time 1", "  Variable x became true at time 2",
                "  Variable x became true at time 3", "  Variable x became true at time 4",
                "  Variable x became true at time 5")

        Dim rows As String()() = TimesShownFor(1)

        Assert.Equal(2, rows.Length)
        ' Seven times fill six per row, giving two rows. 0.0004 shows as "0", and 1234.5678 shows
        ' rounded to three decimals with a group separator.
        Assert.Equal({"0", "1,234.568", "1", "2", "3", "4"}, rows(0))
        Assert.Equal("5", rows(1)(0))
    End Sub

    <Fact>
    Public Sub DoubleClickOnVariablesShowsTheirNamesOnBothGrids()
        LoadLog(Sample)

        Assert.Equal("  valve.dp ", MessageOf(form.nlView, 1, 2))
        Assert.Equal("  pump.flow " & vbNewLine & "  tank.level ", MessageOf(form.nlView_x0, 1, 2))
        ' A double-click on a column other than Variables opens no box.
        Assert.Null(MessageOf(form.nlView, 1, 0))
    End Sub

    <Fact>
    Public Sub ResizeMakesTabsAndGridsFollowTheWindow()
        form.Size = New Drawing.Size(900, 700)

        ' A 900x700 window gives a tab control 24 narrower and 88 shorter; each view is 8 narrower
        ' and 24 shorter than the tab.
        Assert.Equal(New Drawing.Size(876, 612), form.TabControl1.Size)
        For Each view As Control In {form.RichTextBox1, form.C1FlexGrid1, form.nlView, form.nlView_x0}
            Assert.Equal(New Drawing.Size(868, 588), view.Size)
        Next
        ' Stretched columns track the width and leave a fixed amount for the other columns: 89 in
        ' the events grid, 215 in the systems grid.
        Assert.Equal(868 - 89, form.C1FlexGrid1.Cols(0).Width)
        Assert.Equal(868 - 215, form.nlView_x0.Cols(2).Width)
    End Sub

    <Fact>
    Public Sub EventsTakeTheNextEventTimeOnceAndCountRepeats()
        LoadLog("Expression a > 1 became true",
                "Expression a > 1 became true",
                "during event at Time : 0.0001",
                "during event at Time : 6",
                "Expression b became true",
                "during event at Time : 6",
                "Expression never became true")

        Assert.Equal({"a > 1|2"}, RowsOf(form.viewEvents_x0))
        Assert.Equal({"b|1"}, RowsOf(form.C1FlexGrid1))
        ' "a > 1" twice takes the first event time, 0.0001, for both entries, so it lands only in
        ' the t<0.001 grid with count 2. b takes the next 6, shown once with five empty cells.
        ' "never" has no later event time and gives no row.
        Assert.Equal({"6", Nothing, Nothing, Nothing, Nothing, Nothing}, TimesShownFor(1)(0))

        ' The log's dot times read the same where the culture writes a comma.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        LoadLog("Expression a became true", "during event at Time : 0.0001", "  Variable x became true at time 3.5")

        Assert.Equal({"a|1"}, RowsOf(form.viewEvents_x0))
        Assert.Equal({"x became true|1"}, RowsOf(form.C1FlexGrid1))
        ' Parsing ignores the culture, but the shown time uses it.
        Assert.Equal("3,5", TimesShownFor(1)(0)(0))
    End Sub

    <Fact>
    Public Sub NonlinearSystemsSplitAtExactlyZeroSkipHeaderLinesAndCountRepeats()
        LoadLog("Solving nonlinear system = 3",
                " solved iteratively at Time = 1E-09",
                " a = 1",
                " b = 2",
                "  x = 1",
                "  Acc. number of residues",
                "  y",
                "Residual: 0",
                "Solving nonlinear system = 3",
                " solved iteratively at Time = 5",
                " c",
                " d",
                "  z = 9",
                "Residual: 0",
                "Solving nonlinear system = 4",
                " solved iteratively at Time = 0",
                " e",
                " f",
                "  w = 0",
                "Residual: 0")

        ' 1E-09 is not exactly zero, so both system 3 entries count here, but only the first
        ' entry's variables are kept. " a = 1" and " b = 2" are dropped as header lines, as are
        ' "Acc." lines; "  y" has no "=" and is kept whole.
        Assert.Equal({"3|2|  x " & vbNewLine & "  y"}, RowsOf(form.nlView))
        Assert.Equal({"4|1|  w "}, RowsOf(form.nlView_x0))
    End Sub

    <Fact>
    Public Sub SearchGivesMinusOneForWhatIsAbsent()
        Dim events As New EventCollection
        Dim systems As New NLCollection
        ' Both searches report -1 on an empty collection; otherwise they give the zero-based index
        ' of the match.
        Assert.Equal(-1, events.Search("a"))
        Assert.Equal(-1, systems.Search(1))

        events.Add("a")
        events.Add("b", 1.0)
        systems.Add(1, "x")
        systems.Add(2, "y")
        Assert.Equal(1, events.Search("b"))
        Assert.Equal(-1, events.Search("c"))
        Assert.Equal(1, systems.Search(2))
        Assert.Equal(-1, systems.Search(3))
    End Sub
End Class
