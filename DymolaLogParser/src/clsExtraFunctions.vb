''' <summary>
''' Tallies numbered messages so that each number is stored once, with its text and how often it was
''' added. Add calls Search, a linear scan that returns the item's index or -1. A repeated number
''' only increments the count and keeps the first text.
''' </summary>
Public Class NLItem
    Public text As String
    Public number As Integer
    Public count As Integer
End Class

Public Class NLCollection
    Inherits CollectionBase

    Sub New()
        MyBase.New()
    End Sub

    Sub Add(ByVal NLNumber As Integer, ByVal NLString As String)
        Dim idx As Integer

        idx = Search(NLNumber)
        If idx >= 0 Then
            'Already in collection, add to count
            Dim i As NLItem = Me.Item(idx)
            i.count += 1
        Else
            Dim newi As New NLItem
            newi.number = NLNumber
            newi.text = NLString
            newi.count = 1
            List.Add(newi)
        End If

    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As NLItem
        Get
            Return CType(List(index), NLItem)
        End Get
    End Property
    Public Overridable Function Search(ByVal NLNumber As Integer) As Integer
        Dim i As Integer = 0

        If Count > 0 Then
            ' The scan stops at the last index, so the check below decides the result; searching 9
            ' among numbers 3 and 7 ends at i=1 and returns -1.
            While (Item(i).number <> NLNumber) And (i < Count - 1)
                i += 1
            End While
            If Item(i).number = NLNumber Then
                Return i
            Else
                Return -1
            End If
        Else
            Return -1
        End If
    End Function

    Public Sub RemoveAt(ByVal index As Integer)
        ' Check that the index is valid
        ' before removing the item.
        If index >= 0 Then
            ' Only negative indices are filtered out here.
            MyBase.RemoveAt(index)
        End If
    End Sub

End Class
