Public Class EventItem
	Public text As String
	Public number As Integer
	Public times As New System.Collections.ArrayList
	Public needsTime As Boolean
End Class
Public Class EventCollection
	Inherits System.Collections.CollectionBase

	' Add a new event to the list. If the event already exists, then increase number
	' and mark it as needing a time
	' This Add method is for events without time stamps 
	Public Sub Add(ByVal EventString As String)
		Dim index As Integer = Search(EventString)
		If index >= 0 Then
			Me.Item(index).number += 1
			' An untimed occurrence sets needsTime even if earlier occurrences recorded times,
			' so the flag reflects only the latest Add, and times can hold fewer entries than
			' number.
			Me(index).needsTime = True
		Else
			Dim e As New EventItem
			e.text = EventString
			e.number = 1
			e.needsTime = True
			List.Add(e)
		End If
	End Sub

	' Add a new event to the list. If the event already exists, then increase number,
	' record the time and mark it as not needing a time
	' This Add method is for events with a single time stamp
	Public Sub Add(ByVal EventString As String, ByVal time As Double)

		Dim index As Integer = Search(EventString)
		If index >= 0 Then
			Me.Item(index).number += 1
			Me(index).times.Add(time)
			' Cleared even when earlier occurrences of this text arrived without a time.
			Me(index).needsTime = False
		Else
			Dim e As New EventItem
			e.text = EventString
			e.number = 1
			e.times.Add(time)
			e.needsTime = False
			List.Add(e)
		End If

	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As EventItem
		Get
			Return CType(List(index), EventItem)
		End Get
	End Property

	' Seach compares EventString to the text of every item in the collection
	' It returns the index of the item in the list if
	' a match is found. Otherwise -1
	Public Overridable Function Search(ByVal EventString As String) As Integer
		' index never passes Count - 1, so Item(index) stays in range even though And
		' evaluates both conditions.
		Dim index As Integer = 0

		' Verify that the list contains something
		If Count > 0 Then
			' Assume a match has not yet been found and 
			' while incrementing index from 0 to Count - 1, 
			' search for a match
			Do While Item(index).text <> EventString _
			  And index < Count - 1
				index += 1
			Loop

			' Determine whether a match has been found
			If Item(index).text = EventString Then
				Return index
			Else
				Return -1
			End If
		Else
			Return -1
		End If
	End Function

	Public Sub RemoveAt(ByVal index As Integer)
		' Only permit non-negative indices
		If index >= 0 Then
			' Indices at or beyond Count still reach the base class, which throws for them.
			MyBase.RemoveAt(index)
		End If
	End Sub
End Class
