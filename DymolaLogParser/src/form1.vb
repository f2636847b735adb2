' Loads a simulation log the user picks, parses it into events and nonlinear-system solve blocks,
' and fills grids with them. Button1_Click reads the whole file into a string array, passes it to
' ParseFile, then shows the raw text. ParseFile rebuilds the three collection fields from scratch,
' then refills the four grids from them, splitting entries by whether they happened at time zero.
' The double-click handlers read the same collections afterwards and use the grid row to find an
' entry, so each grid must stay in the same order as its collection.
Imports System.IO
Imports System.Text

Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' ParseFile replaces each of these with a new instance on every parse, and the double-click
    ''' handlers read whatever the last parse built.
    ''' </summary>
    Private eventList As New EventCollection
    ''' <summary>
    ''' Solve blocks whose iteration ran at time 0 go here; all others go into nlList.
    ''' </summary>
    Private nlList_x0 As New NLCollection
    Private nlList As New NLCollection

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        With OpenFileDialog1
            .Filter = "Dymosim log file (*.txt)|*.txt"
            .AddExtension = True
            .CheckFileExists = True
            .CheckPathExists = True
            .Multiselect = False
            If .ShowDialog() = DialogResult.OK Then
                Dim sRead As StreamReader
                sRead = New StreamReader(.FileName)
                Dim line As String
                Dim lcol As New ArrayList
                ' Lines are gathered until ReadLine returns Nothing at the end of the file, and
                ' are then copied into a plain array.
                Do
                    line = sRead.ReadLine()
                    If Not IsNothing(line) Then
                        lcol.Add(line)
                    End If
                Loop While Not line Is Nothing
                sRead.Close()
                Dim lines() As String
                ' An empty file gives ReDim lines(-1), a zero-length array, so ParseFile's loop
                ' never runs.
                ReDim lines(lcol.Count - 1)
                Dim idx As Integer
                For idx = 0 To lcol.Count - 1
                    lines(idx) = CType(lcol(idx), String)
                Next
                ParseFile(lines)
                RichTextBox1.Lines = lines
            End If
        End With
    End Sub

    ''' <summary>
    ''' Walks the lines once as a state machine. Event lines add to eventList. A "Solving nonlinear
    ''' system" header opens a block that collects iteration variable names until a "Residual:" line
    ''' closes it. Times are attached along the way, and the grids are then rebuilt from the
    ''' collections.
    ''' </summary>
    Private Sub ParseFile(ByVal lines() As String)
        Dim idx, eidx, cnt As Integer
        Dim line As String
        Dim lineIdx As Integer
        Dim lidx As Integer = 0
        Dim x0 As Boolean
        Dim evItem As EventItem
        lineIdx = 0
        eventList = New EventCollection
        nlList_x0 = New NLCollection
        nlList = New NLCollection
        Dim evText As StringBuilder
        Do While lineIdx < lines.Length
            line = lines(lineIdx)
            idx = line.IndexOf("Expression")
            ' IndexOf = 0 means the line starts with the phrase. Column 11 is just past
            ' "Expression ", and the text runs up to "became".
            If idx = 0 Then
                eidx = line.IndexOf("became")
                eventList.Add(line.Substring(11, eidx - 11).Trim)
            Else
                idx = line.IndexOf("  Variable")
                If idx = 0 Then
                    eidx = line.IndexOf("at time")
                    ' Column 11 is just past "  Variable " (2 + 8 + 1). eidx + 8 skips "at time ".
                    ' The log writes times with a dot, whatever the machine's culture.
                    eventList.Add(line.Substring(11, eidx - 11).Trim, Double.Parse(line.Substring(eidx + 8).Trim, Globalization.CultureInfo.InvariantCulture))
                Else
                    idx = line.IndexOf("Solving nonlinear system")
                    If idx = 0 Then
                        eidx = line.IndexOf("=")
                        ' Mid is 1-based, so the 0-based index of "=" plus 2 starts right after
                        ' the sign. lidx holds the block number and also acts as the
                        ' inside-a-block flag, since names are collected only while it is above
                        ' zero.
                        lidx = CInt(Mid(line, eidx + 2))
                        cnt = 0
                        x0 = False
                        evText = New StringBuilder(20)
                    Else
                        idx = line.IndexOf("during event at Time")
                        ' The time after ": " goes to every event still flagged needsTime.
                        ' Clearing the flag means each pending event takes one time.
                        If idx > -1 Then
                            idx = line.IndexOf(":")
                            Dim t As Double = Double.Parse(line.Substring(idx + 2), Globalization.CultureInfo.InvariantCulture)
                            For Each evItem In eventList
                                If evItem.needsTime Then
                                    evItem.times.Add(t)
                                    evItem.needsTime = False
                                End If
                            Next
                        Else
                            cnt += 1
                            eidx = line.IndexOf("iteratively at Time")
                            If eidx >= 0 Then
                                eidx = line.IndexOf("=")
                                Dim t As Double = Double.Parse(Mid(line, eidx + 2), Globalization.CultureInfo.InvariantCulture)
                                ' A solve at exactly time 0 marks the whole block as
                                ' initialization, which sends it to nlList_x0 when it closes.
                                If (t = 0) Then
                                    x0 = True
                                End If
                            Else
                                If cnt >= 4 Then
                                    eidx = line.IndexOf("Residual:")
                                    ' "Residual:" closes the block. Resetting lidx and cnt to 0
                                    ' stops collection until the next header.
                                    If eidx = 0 Then
                                        If x0 Then
                                            nlList_x0.Add(lidx, evText.ToString)
                                        Else
                                            nlList.Add(lidx, evText.ToString)
                                        End If
                                        lidx = 0
                                        cnt = 0
                                    ElseIf lidx > 0 Then
                                        ' Only the name part to the left of "=" is kept. The eidx
                                        ' > 0 test keeps a line that starts with "=" whole. Names
                                        ' are separated by newlines for the double-click message
                                        ' box.
                                        If line.IndexOf("Acc. number of") = -1 Then
                                            If evText.Length > 0 Then
                                                evText.Append(vbNewLine)
                                            End If
                                            eidx = line.IndexOf("=")
                                            If eidx > 0 Then
                                                evText.Append(Strings.Left(line, eidx))
                                            Else
                                                evText.Append(line)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            lineIdx = lineIdx + 1
        Loop
        idx = 1
        eidx = 1
        ' Row 0 is the header, so removing Count - 1 rows from row 1 clears every data row. idx
        ' and eidx track the next free row of each grid.
        C1FlexGrid1.Rows.RemoveRange(1, (C1FlexGrid1.Rows.Count - 1))
        viewEvents_x0.Rows.RemoveRange(1, (viewEvents_x0.Rows.Count - 1))
        For Each evItem In eventList
            Dim isX0 As Boolean = False
            Dim notx0 As Boolean = False
            Dim v As Object
            For Each v In evItem.times
                ' Times below 0.001 count as initial. An event with times on both sides lands in
                ' both grids, and one with no times lands in neither.
                If CDbl(v) < 0.001 Then
                    isX0 = True
                Else
                    notx0 = True
                End If
            Next
            If isX0 Then
                viewEvents_x0.Rows.Add()
                viewEvents_x0(eidx, 0) = evItem.text
                viewEvents_x0(eidx, 1) = evItem.number
                eidx += 1
            End If
            If notx0 Then
                C1FlexGrid1.Rows.Add()
                C1FlexGrid1(idx, 0) = evItem.text
                C1FlexGrid1(idx, 1) = evItem.number
                idx += 1
            End If
        Next
        Dim itm As NLItem

        idx = 1
        nlView.Rows.RemoveRange(1, (nlView.Rows.Count - 1))
        For Each itm In nlList
            Dim tt As New ToolTip
            nlView.Rows.Add()
            ' The columns are number, count and text, matching what the double-click handler reads
            ' back from column 2.
            nlView(idx, 0) = itm.number
            nlView(idx, 1) = itm.count
            nlView(idx, 2) = itm.text
            idx += 1
        Next

        idx = 1
        nlView_x0.Rows.RemoveRange(1, (nlView_x0.Rows.Count - 1))
        For Each itm In nlList_x0
            Dim tt As New ToolTip
            nlView_x0.Rows.Add()
            nlView_x0(idx, 0) = itm.number
            nlView_x0(idx, 1) = itm.count
            nlView_x0(idx, 2) = itm.text
            idx += 1
        Next
    End Sub

    Private Sub ResizeForm(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        ' handles the form window + all contents being resized

        TabControl1.Width = Me.Width - 24
        ' Fixed offsets leave room for the form border and the tab headers. The last column of
        ' each grid takes whatever width the other columns leave.
        TabControl1.Height = Me.Height - 88
        RichTextBox1.Width = Me.Width - 32
        RichTextBox1.Height = Me.Height - 112
        C1FlexGrid1.Width = Me.Width - 32
        C1FlexGrid1.Height = Me.Height - 112
        C1FlexGrid1.Cols(0).Width = Me.C1FlexGrid1.Width - 89
        nlView.Width = Me.Width - 32
        nlView.Height = Me.Height - 112
        nlView.Cols(2).Width = nlView.Width - 215
        nlView_x0.Width = Me.Width - 32
        nlView_x0.Height = Me.Height - 112
        nlView_x0.Cols(2).Width = nlView_x0.Width - 215
    End Sub

    Private Sub nlView_x0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nlView_x0.DoubleClick
        If nlView_x0.Col = 2 Then
            ' Grid row 1 is the first data row, so Row - 1 indexes the collection in the order the
            ' grid was filled. Only column 2, the text, opens the box.
            MsgBox(nlList_x0.Item(nlView_x0.Row - 1).text, MsgBoxStyle.Information, "Iteration variables")
        End If
    End Sub

    Private Sub nlView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nlView.DoubleClick
        If nlView.Col = 2 Then
            MsgBox(nlList.Item(nlView.Row - 1).text, MsgBoxStyle.Information, "Iteration variables")
        End If
    End Sub

    Private Sub eventView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles C1FlexGrid1.DoubleClick

        Dim thisEvent As EventItem
        ' The event is looked up again by the clicked cell's text through Search, and its recorded
        ' times are shown in a ViewData dialog.
        thisEvent = eventList.Item(eventList.Search(CStr(C1FlexGrid1.Item(C1FlexGrid1.Row, C1FlexGrid1.Col))))

        Dim view As New ViewData
        view.showdialog(thisEvent.times)
    End Sub

End Class
