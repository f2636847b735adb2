''' <summary>
''' Displays a list of times as a six-column grid in a modal dialog, filling it row by row, and the
''' button closes the dialog.
''' </summary>
Public Class ViewData

    Public Function showdialog(ByVal times As ArrayList) As System.Windows.Forms.DialogResult
        Dim i As Integer = 0
        Dim r As Integer = 0
        Dim time As Double
        Dim d As Object

        'clear grid
        Data.Rows.RemoveRange(0, Data.Rows.Count)
        Data.Rows.Add()
        For Each d In times
            time = CType(d, Double)
            ' Columns 0 to 5 are filled; the seventh value starts a new row, so 8 times fill one
            ' row and two cells of the next.
            If i > 5 Then
                Data.Rows.Add()
                i = 0
                r += 1
            End If
            ' Values below 0.0005 are written as an explicit "0", since the three-decimal format
            ' would round them away.
            If time < 0.0005 Then
                Data.Item(r, i) = "0"
            Else
                Data.Item(r, i) = time.ToString("#,###.###")
            End If
            i += 1
        Next
        Return MyBase.ShowDialog()
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
