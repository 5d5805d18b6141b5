Option Compare Text

Imports PriroLor.Util.Misc

Namespace Util.Form
<Runtime.InteropServices.ComVisible(False)>
Public Class DataGridViewStatus

	''' <summary>
	''' Saved state of one grid: sort column name, direction and keys of the selected rows.
	''' </summary>
	Protected Class DgvStatus
		Property SortColumn As String = Nothing
		Property SortDirection As System.ComponentModel.ListSortDirection = System.ComponentModel.ListSortDirection.Ascending
		''' <summary> HashSet con le righe selezionate. E' possibile memorizzare o le stringhe o gli hashValues delle righe selezionate. </summary>
		Property SelectedRows As HashSet(Of Object) = New HashSet(Of Object)
	End Class

	''' <summary>
	''' Keyed only by grid Name, so grids with the same Name on different forms share one entry.
	''' Entries are never removed here.
	''' </summary>
	Protected Shared ReadOnly hashMap As New Dictionary(Of String, DgvStatus)

	''' <summary> Memorizza lo stato della DataGridView con chiave 'dgv.Name' restituendo la reference all'oggetto di stato, eventualmente creato. </summary>
	''' <param name="dgv"> oggetto DataGridView di cui recuperare lo stato </param>
	''' <returns> Nothing su input DataGridView Nothing o con parameter Name Nothing or empty string </returns>
	Protected Shared ReadOnly Property Status(dgv As DataGridView) As DgvStatus
		Get
			If dgv Is Nothing OrElse dgv.Name Is Nothing OrElse dgv.Name = "" Then Return Nothing
			If Not hashMap.ContainsKey(dgv.Name) Then
				Dim r As New DgvStatus
				hashMap.Add(dgv.Name, r)
				Return r
			Else
				Return hashMap(dgv.Name)
			End If
		End Get
	End Property

	Public Shared Function DgvSaveSortColumn(dgv As DataGridView) As Boolean
		Dim currentStatus As DgvStatus = Status(dgv)
		If currentStatus Is Nothing Then Return False
		Select Case dgv.SortOrder
			Case SortOrder.Ascending
				currentStatus.SortDirection = System.ComponentModel.ListSortDirection.Ascending
			Case SortOrder.Descending
				currentStatus.SortDirection = System.ComponentModel.ListSortDirection.Descending
			' An unsorted grid clears the saved column, so a later load does nothing.
			Case SortOrder.None
				currentStatus.SortColumn = Nothing
				Return False
		End Select
		currentStatus.SortColumn = dgv.SortedColumn?.Name
		Return True
	End Function

	Public Shared Function DgvLoadSortColumn(dgv As DataGridView) As Boolean
		Dim currentStatus As DgvStatus = Status(dgv)
		' The column is looked up by name in this grid, which may be a new instance of the saved one.
		If currentStatus Is Nothing OrElse currentStatus.SortColumn Is Nothing OrElse dgv.Columns(currentStatus.SortColumn) Is Nothing Then Return False
		dgv.Sort(dgv.Columns(currentStatus.SortColumn), currentStatus.SortDirection)
		Return True
	End Function

	''' <summary> Se ho in input un DataGridView associato '(I)IGenericEqualityComparer' memorizzo l'hashvalue, altrimenti la ToString </summary>
	Public Shared Function DgvSaveSelectedRows(dgv As DataGridView) As Boolean
		Dim currentStatus As DgvStatus = Status(dgv)
		If currentStatus Is Nothing Then Return False
		' Earlier keys are cleared first. Rows without a DataBoundItem are skipped, yet True is
		' still returned when any row is selected.
		currentStatus.SelectedRows.Clear()
		If dgv.SelectedRows.Count > 0 Then
			For locI = 0 To dgv.SelectedRows.Count - 1
				If dgv.SelectedRows(locI).DataBoundItem Is Nothing Then Continue For
				If TypeOf dgv.SelectedRows(locI).DataBoundItem Is IGenericEqualityComparer Then
					Dim icmp As IGenericEqualityComparer = dgv.SelectedRows(locI).DataBoundItem
					currentStatus.SelectedRows.Add(icmp.GetHashValue)
				Else
					currentStatus.SelectedRows.Add(dgv.SelectedRows(locI).DataBoundItem.ToString)
				End If
			Next
			Return True
		Else
			Return False
		End If
	End Function

	Public Shared Function DgvLoadSelectedRows(dgv As DataGridView) As Boolean
		Dim currentStatus As DgvStatus = Status(dgv)
		If currentStatus Is Nothing OrElse Not currentStatus.SelectedRows.Any Then Return False
		dgv.ClearSelection()
		' Loops over a copy because keys with no matching row are removed from the set inside the
		' loop. Returns True only if at least one row was restored.
		For Each locO In currentStatus.SelectedRows.ToList
			If Not DgvSelectRowByHash(dgv, locO) Then
				currentStatus.SelectedRows.Remove(locO)
			End If
		Next
		Return currentStatus.SelectedRows.Any
	End Function

	Public Shared Function DgvSelectRowByHash(dgv As DataGridView, hashValue As Object) As Boolean
		If dgv Is Nothing Then Return False
		For locI = 0 To dgv.Rows.Count - 1
			If dgv.Rows(locI).DataBoundItem Is Nothing Then Continue For
			Dim match As Boolean = False
			If TypeOf dgv.Rows(locI).DataBoundItem Is IGenericEqualityComparer Then
				match = CType(dgv.Rows(locI).DataBoundItem, IGenericEqualityComparer).Equals(hashValue)
			Else
				' Option Compare Text makes this string match case-insensitive.
				match = dgv.Rows(locI).DataBoundItem.ToString = hashValue
			End If
			If match Then
				dgv.Rows(locI).Selected = True
				' Only the first matching row is selected. The grid scrolls to it when it is off
				' screen.
				If Not dgv.Rows(locI).Displayed Then dgv.FirstDisplayedScrollingRowIndex = locI
				Return True
			End If
		Next
		Return False
	End Function


	Public Shared Function DgvSaveSortSelected(dgv As DataGridView) As Boolean
		' And, not AndAlso, so both saves always run even when the first returns False.
		Return DgvSaveSortColumn(dgv) And DgvSaveSelectedRows(dgv)
	End Function

	Public Shared Function DgvLoadSortSelected(dgv As DataGridView) As Boolean
		Return DgvLoadSortColumn(dgv) And DgvLoadSelectedRows(dgv)
	End Function

End Class
End Namespace
