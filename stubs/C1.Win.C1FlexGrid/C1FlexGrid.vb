' Stand-in for the commercial C1FlexGrid grid, which no registry serves. Written from the calls of
' DymolaLogParser's forms alone, on Windows Forms' own DataGridView: grid row 0 is the fixed caption
' row (the column headers) unless Rows.Fixed is 0, and the other rows are the DataGridView's rows.
Namespace C1.Win.C1FlexGrid

    Public Class C1FlexGrid
        Inherits DataGridView

        Private ReadOnly rowList As RowCollection
        Public Styles As CellStyleCollection

        Public Sub New()
            rowList = New RowCollection(Me)
            AllowUserToAddRows = False
            RowHeadersVisible = False
            SelectionMode = DataGridViewSelectionMode.CellSelect
        End Sub

        ' "count,...,Columns:0{Width:w;Caption:"text";AllowEditing:False;}<tab>1{...}<tab>"
        Public WriteOnly Property ColumnInfo() As String
            Set(ByVal value As String)
                Dim parts() As String = value.Split(","c)
                ' Only the column count is read from the leading numbers; the other numbers are
                ' ignored here, although the real grid applies them.
                ColumnCount = CInt(parts(0))
                Dim spec As String
                For Each spec In value.Substring(value.IndexOf("Columns:") + 8).Split(ControlChars.Tab)
                    Dim open As Integer = spec.IndexOf("{")
                    If open > 0 Then
                        Dim column As DataGridViewColumn = Columns(CInt(spec.Substring(0, open)))
                        column.SortMode = DataGridViewColumnSortMode.NotSortable
                        Dim entry As String
                        ' Only Width, Caption and AllowEditing are applied; any other key is
                        ' ignored here, whereas the real grid applies them.
                        For Each entry In spec.Substring(open + 1).TrimEnd("}"c).Split(";"c)
                            Dim colon As Integer = entry.IndexOf(":")
                            If colon > 0 Then
                                Dim setting As String = entry.Substring(colon + 1)
                                Select Case entry.Substring(0, colon)
                                    Case "Width"
                                        column.Width = CInt(setting)
                                    Case "Caption"
                                        column.HeaderText = setting.Trim(""""c)
                                    Case "AllowEditing"
                                        column.ReadOnly = Not CBool(setting)
                                End Select
                            End If
                        Next
                    End If
                Next
            End Set
        End Property

        Public Shadows ReadOnly Property Rows() As RowCollection
            Get
                Return rowList
            End Get
        End Property

        Public ReadOnly Property Cols() As DataGridViewColumnCollection
            Get
                Return Columns
            End Get
        End Property

        Default Public Shadows Property Item(ByVal row As Integer, ByVal col As Integer) As Object
            Get
                ' Every fixed row reads and writes the same column header. The real grid keeps
                ' separate cells for each fixed row.
                If row < rowList.Fixed Then
                    Return Columns(col).HeaderText
                End If
                Return MyBase.Rows(row - rowList.Fixed).Cells(col).Value
            End Get
            Set(ByVal value As Object)
                If row < rowList.Fixed Then
                    Columns(col).HeaderText = CStr(value)
                Else
                    MyBase.Rows(row - rowList.Fixed).Cells(col).Value = value
                End If
            End Set
        End Property

        ' Row and column of the current cell, -1 when there is none.
        Public ReadOnly Property Row() As Integer
            Get
                If CurrentCell Is Nothing Then Return -1
                Return CurrentCell.RowIndex + rowList.Fixed
            End Get
        End Property

        Public ReadOnly Property Col() As Integer
            Get
                If CurrentCell Is Nothing Then Return -1
                Return CurrentCell.ColumnIndex
            End Get
        End Property
    End Class

    Public Class RowCollection
        Private ReadOnly grid As C1FlexGrid
        Private ReadOnly gridRows As DataGridViewRowCollection
        Private fixedCount As Integer = 1

        Friend Sub New(ByVal owner As C1FlexGrid)
            grid = owner
            gridRows = CType(owner, DataGridView).Rows
        End Sub

        ' Counts the fixed rows too.
        Public Property Count() As Integer
            Get
                Return gridRows.Count + fixedCount
            End Get
            Set(ByVal value As Integer)
                Dim wanted As Integer = Math.Max(value - fixedCount, 0)
                Do While gridRows.Count > wanted
                    gridRows.RemoveAt(gridRows.Count - 1)
                Loop
                If gridRows.Count < wanted Then
                    gridRows.Add(wanted - gridRows.Count)
                End If
            End Set
        End Property

        Public Property Fixed() As Integer
            Get
                Return fixedCount
            End Get
            Set(ByVal value As Integer)
                fixedCount = value
                grid.ColumnHeadersVisible = value > 0
            End Set
        End Property

        Public Sub Add()
            gridRows.Add()
        End Sub

        Public Sub RemoveRange(ByVal index As Integer, ByVal count As Integer)
            Dim i As Integer
            For i = 1 To count
                gridRows.RemoveAt(index - fixedCount)
            Next
        End Sub
    End Class

    ' Holds the style definitions the designer gives; the grid draws with DataGridView's own styles.
    Public Class CellStyleCollection
        Private ReadOnly definition As String

        Public Sub New(ByVal styles As String)
            definition = styles
        End Sub
    End Class

End Namespace
