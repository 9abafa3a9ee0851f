' Four Grasshopper components remove items from a generic list and output the remaining items in
' their original order, choosing them by a fixed period, by a repeating Boolean mask, or by
' explicit indices. Each reads its inputs in SolveInstance through IGH_DataAccess and stops with
' no output on missing or unusable input. Otherwise it builds a new list and writes it to output
' 0, and nothing is kept between calls. The two index-based classes share name, nickname and icon
' but differ in GUID, exposure, null handling and the optional wrap input.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
	''' <summary>
	''' Keeps the items whose one-based position is not a multiple of N, so the first removed item
	''' is at zero-based index N - 1.
	''' </summary>
	Public Class Component_CullNthItem
		Inherits GH_Component
		Implements IGH_InitCodeAware

		Public Sub New()
			MyBase.New("Cull Nth", "CullN", "Cull (remove) every Nth element in a list.", "Sets", "Sequence")
		End Sub

		''' <summary>
		''' Typed initialization code goes to input 1, the cull frequency, not to the list.
		''' </summary>
		Public Sub SetInitCode(code As String) Implements IGH_InitCodeAware.SetInitCode
			AssignInitCodeToInputParameter(1, code)
		End Sub

		Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
			pManager.Register_GenericParam("List", "L", "List to cull", GH_ParamAccess.list)
			' The default frequency of 2 removes every second item.
			pManager.Register_IntegerParam("Cull frequency", "N", "Cull frequency", 2)
		End Sub

		Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
			pManager.Register_GenericParam("List", "L", "Culled list")
		End Sub

		Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
			Dim culledList As List(Of IGH_Goo)
			Dim inputList As List(Of IGH_Goo)
			Dim cullFrequency As GH_Integer = Nothing

			If Not DA.GetData(1, cullFrequency) Then Return
			If Not cullFrequency.IsValid Then Return

			' Frequencies below 2 give no output at all; 1 would remove every item and 0 would
			' make the Mod below divide by zero.
			If cullFrequency.Value < 2 Then Return

			inputList = New List(Of IGH_Goo)
			If Not DA.GetDataList(0, inputList) Then Return
			If inputList.Count = 0 Then Return

			culledList = New List(Of IGH_Goo)
			Dim i As Integer
			For i = 0 To inputList.Count - 1
				If (i + 1) Mod (cullFrequency.Value) <> 0 Then
					culledList.Add(inputList(i))
				End If
			Next

			DA.SetDataList(0, culledList)
		End Sub

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.primary
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Default_24x24_CullArrayNth
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{932B9817-FCC6-4ac3-B5FD-C0E8EEADC53F}")
			End Get
		End Property
		Protected Overrides ReadOnly Property HelpDescription As String
			Get
				Return Description & " Culling starts at {frequency - 1}. If you need to offset the cull frequency you should consider using a [Cull Pattern] component. <BR><BR>" & vbCrLf & "An example of a Cull N operation. Input: <BR><BR>" & vbCrLf & "List = {<i>A, B, C, D, E, F, G, H, I, J, K, L, M, N</i>} <BR>" & vbCrLf & "Frequency = 3<BR><BR>" & vbCrLf & "Output:<BR><BR>" & vbCrLf & "List = {<i>A, B, D, E, G, H, J, K, M, N</i>}"
			End Get
		End Property
	End Class
	''' <summary>
	''' Walks the input list and a Boolean mask in step, restarting the mask when it runs out; an
	''' item is kept where its mask entry is True and dropped where it is False.
	''' </summary>
	Public Class Component_CullPattern
		Inherits GH_Component
		Public Sub New()
			MyBase.New("Cull Pattern", "Cull", "Cull (remove) elements in a list using a repeating bit mask.", "Sets", "Sequence")
		End Sub

		Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
			pManager.Register_GenericParam("List", "L", "List to cull", GH_ParamAccess.list)
			pManager.Register_BooleanParam("Cull Pattern", "P", "Culling pattern", GH_ParamAccess.list)
			' Default mask False, False, True, True, used when nothing is connected, keeps only
			' indices 2 and 3 of every group of four items.
			Dim patternAccess As Param_Boolean = Params.Input(1)
			patternAccess.AddPersistentData(False)
			patternAccess.AddPersistentData(False)
			patternAccess.AddPersistentData(True)
			patternAccess.AddPersistentData(True)
		End Sub

		Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
			pManager.Register_GenericParam("List", "L", "Culled list")
		End Sub

		Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
			Dim culledList As List(Of IGH_Goo)
			Dim inputList As New List(Of IGH_Goo)
			Dim patternList As New List(Of GH_Boolean)
			Dim i, patternIndex As Integer

			If Not DA.GetDataList(0, inputList) Then Return
			If Not DA.GetDataList(1, patternList) Then Return

			If inputList.Count = 0 Then Return
			' An empty mask gives no output; patternList(0) would otherwise fail on the first
			' item.
			If patternList.Count = 0 Then Return

			patternIndex = 0
			culledList = New List(Of IGH_Goo)
			For i = 0 To inputList.Count - 1
				' Null mask entries are replaced in place with False, so they drop their item and
				' are already filled on the next cycle through the mask.
				If patternList(patternIndex) Is Nothing Then patternList(patternIndex) = New GH_Boolean(False)
				If patternList(patternIndex).Value Then culledList.Add(inputList(i))

				patternIndex += 1
				' With a 4-entry mask over 14 items, indices 0 to 13 use mask entries 0, 1, 2, 3,
				' 0, 1, 2, 3 and so on.
				If patternIndex >= patternList.Count Then patternIndex = 0
			Next

			DA.SetDataList(0, culledList)
		End Sub

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.primary
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Default_24x24_CullArrayPattern
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{008E9A6F-478A-4813-8C8A-546273BC3A6B}")
			End Get
		End Property
		Protected Overrides ReadOnly Property HelpDescription As String
			Get
				Return Description & " The bit mask is defined as a list of Boolean values. The bit mask is repeated until all elements in the data list have been evaluated. <BR><BR>" & vbCrLf & "An example of a Cull Pattern operation. Input: <BR><BR>" & vbCrLf & "List = {<i>A, B, C, D, E, F, G, H, I, J, K, L, M, N</i>} <BR>" & vbCrLf & "Pattern = {<i>True, True, False, False</i>}<BR><BR>" & vbCrLf & "Output:<BR><BR>" & vbCrLf & "List = {<i>A, B, E, F, I, J, M, N</i>}"
			End Get
		End Property
	End Class
	Public Class Component_CullIndex_OBSOLETE
		Inherits GH_Component

		Public Sub New()
			MyBase.New("Cull Index", "Cull i", "Cull (remove) indexed elements from a list.", "Sets", "Sequence")
		End Sub

		Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
			pManager.Register_GenericParam("List", "L", "List to cull", GH_ParamAccess.list)
			pManager.Register_IntegerParam("Indices", "I", "Culling indices", GH_ParamAccess.list)
		End Sub

		Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
			pManager.Register_GenericParam("List", "L", "Culled list")
		End Sub

		Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
			Dim culledList As List(Of IGH_Goo)
			Dim inputList As New List(Of IGH_Goo)
			Dim culledIndexList As New List(Of GH_Integer)
			Dim i, j As Integer
			Dim addValue As Boolean

			If Not DA.GetDataList(0, inputList) Then Return
			If Not DA.GetDataList(1, culledIndexList) Then Return

			If inputList.Count = 0 Then Return
			' With no indices the input list passes through unchanged instead of giving no output.
			If culledIndexList.Count = 0 Then
				DA.SetDataList(0, inputList)
				Return
			End If

			' Capacity is preset to the input length, the most the output can hold.
			culledList = New List(Of IGH_Goo)(inputList.Count)
			For i = 0 To inputList.Count - 1
				addValue = True
				For j = 0 To culledIndexList.Count - 1
					If i = culledIndexList(j).Value Then
						addValue = False
						' One match is enough to drop the item, so the rest of the index list is
						' not scanned.
						Exit For
					End If
				Next
				If addValue Then culledList.Add(inputList(i))
			Next

			DA.SetDataList(0, culledList)
		End Sub

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Default_24x24_CullArrayIndex
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{6568E019-F59C-4984-84D6-96BD5BFBE9E7}")
			End Get
		End Property
	End Class
	''' <summary>
	''' Gathers the requested indices into a set without duplicates, optionally wrapping
	''' out-of-range ones into the list, then copies every item whose index is not in the set.
	''' </summary>
	Public Class Component_CullIndex
		Inherits GH_Component
		Implements IGH_InitCodeAware

		Public Sub New()
			MyBase.New("Cull Index", "Cull i", "Cull (remove) indexed elements from a list.", "Sets", "Sequence")
		End Sub

		Public Sub SetInitCode(code As String) Implements IGH_InitCodeAware.SetInitCode
			' Typed initialization code goes to input 1, the index list.
			AssignInitCodeToInputParameter(1, code)
		End Sub

		Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
			pManager.Register_GenericParam("List", "L", "List to cull", GH_ParamAccess.list)
			pManager.Register_IntegerParam("Indices", "I", "Culling indices", GH_ParamAccess.list)
			' Wrap defaults to False, so out-of-range indices are reported rather than wrapped.
			pManager.Register_BooleanParam("Wrap", "W", "Wrap indices to list range", False)
		End Sub

		Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
			pManager.Register_GenericParam("List", "L", "Culled list")
		End Sub

		Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
			Dim culledList As List(Of IGH_Goo)
			Dim inputList As New List(Of IGH_Goo)
			Dim culledIndexList As New List(Of GH_Integer)
			Dim wrap As Boolean = False
			Dim i, j, idx As Integer

			If Not DA.GetDataList(0, inputList) Then Return
			If Not DA.GetDataList(1, culledIndexList) Then Return
			If Not DA.GetData(2, wrap) Then Return

			If inputList.Count = 0 Then Return
			If culledIndexList.Count = 0 Then
				DA.SetDataList(0, inputList)
				Return
			End If

			' Used only as a set of keys, and the Boolean values are never read; key lookup keeps
			' the copy loop from rescanning the index list for each item.
			Dim culledIndices As New SortedList(Of Integer, Boolean)
			For i = 0 To culledIndexList.Count - 1
				' Null index entries are skipped and remove nothing.
				If culledIndexList(i) Is Nothing Then Continue For
				idx = culledIndexList(i).Value
				If idx < 0 OrElse idx >= inputList.Count Then
					' Without wrap, an out-of-range index only raises a remark; it is still stored
					' below but matches no j in 0 to Count - 1, so it removes nothing.
					If wrap Then
						' Wrapping uses the list length as the range, so the result lands in 0 to
						' Count - 1.
						idx = GH_MathUtil.WrapInteger(idx, inputList.Count)
					Else
						AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Culling index is out of range")
					End If
				End If
				' SortedList.Add throws on a duplicate key, so repeated indices such as {1, 1}, or
				' two indices that wrap to the same slot, are skipped here.
				If culledIndices.ContainsKey(idx) Then
					Continue For
				Else
					culledIndices.Add(idx, True)
				End If
			Next

			culledList = New List(Of IGH_Goo)(inputList.Count)
			For j = 0 To inputList.Count - 1
				If culledIndices.ContainsKey(j) Then Continue For
				culledList.Add(inputList(j))
			Next

			DA.SetDataList(0, culledList)
		End Sub

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.primary
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Default_24x24_CullArrayIndex
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{501AECBB-C191-4d13-83D6-7EE32445AC50}")
			End Get
		End Property
	End Class
End Namespace
