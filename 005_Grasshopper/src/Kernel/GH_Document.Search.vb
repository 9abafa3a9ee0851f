Imports System.Drawing
Imports System.Linq
Imports Grasshopper.Kernel.Attributes
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Parameters.Hints

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Document

#Region "Object Access"

    ''' <summary>
    ''' The three filters run in sequence. A rejected entry is set to Nothing rather than removed,
    ''' so indices stay valid inside the For loops. All Nothing entries, including any that were in
    ''' the input, are dropped at the end. A new list is returned.
    ''' </summary>
    Public Shared Function FilterObjects(ByVal in_ As List(Of IGH_DocumentObject), Optional ByVal bSelectedObjects As GH_Filter = GH_Filter.DontCare, Optional ByVal bEnabledObjects As GH_Filter = GH_Filter.DontCare, Optional ByVal bActiveObjects As GH_Filter = GH_Filter.DontCare) As List(Of IGH_DocumentObject)
      Dim out_ As New List(Of IGH_DocumentObject)
      out_.AddRange(in_)

      Select Case bSelectedObjects
        Case GH_Filter.Include
          For i As Integer = 0 To out_.Count - 1
            If out_(i) IsNot Nothing AndAlso (Not out_(i).Attributes.Selected) Then
              out_(i) = Nothing
            End If
          Next
        Case GH_Filter.Exclude
          For i As Integer = 0 To out_.Count - 1
            If out_(i) IsNot Nothing AndAlso (out_(i).Attributes.Selected) Then
              out_(i) = Nothing
            End If
          Next
        Case GH_Filter.DontCare
      End Select

      ' Objects that are not IGH_ActiveObject count as neither enabled nor disabled here, so
      ' Include and Exclude both drop them.
      Select Case bEnabledObjects
        Case GH_Filter.Include
          For i As Integer = 0 To out_.Count - 1
            If out_(i) IsNot Nothing Then
              If TypeOf out_(i) Is IGH_ActiveObject Then
                If (CType(out_(i), IGH_ActiveObject).Locked) Then
                  out_(i) = Nothing
                End If
              Else
                out_(i) = Nothing
              End If
            End If
          Next
        Case GH_Filter.Exclude
          For i As Integer = 0 To out_.Count - 1
            If out_(i) IsNot Nothing Then
              If TypeOf out_(i) Is IGH_ActiveObject Then
                If (Not CType(out_(i), IGH_ActiveObject).Locked) Then
                  out_(i) = Nothing
                End If
              Else
                out_(i) = Nothing
              End If
            End If
          Next
        Case GH_Filter.DontCare
      End Select

      Select Case bActiveObjects
        Case GH_Filter.Include
          For i As Integer = 0 To out_.Count - 1
            If out_(i) IsNot Nothing AndAlso (Not TypeOf out_(i) Is IGH_ActiveObject) Then
              out_(i) = Nothing
            End If
          Next
        Case GH_Filter.Exclude
          For i As Integer = 0 To out_.Count - 1
            If out_(i) IsNot Nothing AndAlso TypeOf out_(i) Is IGH_ActiveObject Then
              out_(i) = Nothing
            End If
          Next
        Case GH_Filter.DontCare
      End Select


      Dim other As New List(Of IGH_DocumentObject)(out_.Count)
      For Each obj As IGH_DocumentObject In out_
        If (obj IsNot Nothing) Then
          other.Add(obj)
        End If
      Next
      Return other
    End Function

    Public Shared Function FilterSelected(ByVal in_ As List(Of IGH_DocumentObject)) As List(Of IGH_DocumentObject)
      Dim out_ As New List(Of IGH_DocumentObject)
      For Each obj As IGH_DocumentObject In in_
        If (obj.Attributes.Selected) Then
          out_.Add(obj)
        End If
      Next
      Return out_
    End Function
    Public Shared Function FilterUnselected(ByVal in_ As List(Of IGH_DocumentObject)) As List(Of IGH_DocumentObject)
      Dim out_ As New List(Of IGH_DocumentObject)
      For Each obj As IGH_DocumentObject In in_
        If (Not obj.Attributes.Selected) Then
          out_.Add(obj)
        End If
      Next
      Return out_
    End Function

    Public Shared Function FilterEnabled(ByVal in_ As List(Of IGH_DocumentObject)) As List(Of IGH_DocumentObject)
      Dim out_ As New List(Of IGH_DocumentObject)
      For Each obj As IGH_DocumentObject In in_
        ' Only unlocked IGH_ActiveObject instances qualify.
        If (TypeOf obj Is IGH_ActiveObject) AndAlso CType(obj, IGH_ActiveObject).Locked = False Then
          out_.Add(obj)
        End If
      Next
      Return out_
    End Function
    ''' <summary>
    ''' Unlike FilterObjects with Exclude, this keeps objects that are not IGH_ActiveObject and
    ''' treats them as disabled.
    ''' </summary>
    Public Shared Function FilterDisabled(ByVal in_ As List(Of IGH_DocumentObject)) As List(Of IGH_DocumentObject)
      Dim out_ As New List(Of IGH_DocumentObject)
      For Each obj As IGH_DocumentObject In in_
        If (Not TypeOf obj Is IGH_ActiveObject) Then
          out_.Add(obj)
        ElseIf CType(obj, IGH_ActiveObject).Locked Then
          out_.Add(obj)
        End If
      Next
      Return out_
    End Function


    Public Shared Function FilterActive(ByVal in_ As List(Of IGH_DocumentObject)) As List(Of IGH_ActiveObject)
      Dim out_ As New List(Of IGH_ActiveObject)
      For Each obj As IGH_DocumentObject In in_
        If (TypeOf obj Is IGH_ActiveObject) Then
          out_.Add(CType(obj, IGH_ActiveObject))
        End If
      Next
      Return out_
    End Function
    Public Shared Function FilterInactive(ByVal in_ As List(Of IGH_DocumentObject)) As List(Of IGH_DocumentObject)
      Dim out_ As New List(Of IGH_DocumentObject)
      For Each obj As IGH_DocumentObject In in_
        If (Not TypeOf obj Is IGH_ActiveObject) Then
          out_.Add(obj)
        End If
      Next
      Return out_
    End Function

    ''' <summary> Test if this object should be selected for a downstream search. </summary>
    ''' <param name="iObj">The object under investigation.</param>
    ''' <returns>True if the object is allowed, false if it should not be selected.</returns>
    <SuppressMessage("ReSharper", "UnusedParameter.Global")>
    Public Shared Function NullFilter(ByVal iObj As IGH_ActiveObject) As Boolean
      ' This accepts every object and is the default filter for the downstream searches.
      Return True
    End Function
    Public Shared Function NonBlankFilter(ByVal iObj As IGH_ActiveObject) As Boolean
      ' Only Blank is rejected. Every other phase passes.
      Select Case iObj.Phase
        Case GH_SolutionPhase.Blank
          Return False
        Case Else
          Return True
      End Select
    End Function

#Region "Selection"
    Public Function FilterObjects(Optional ByVal selectedObjects As GH_Filter = GH_Filter.DontCare, Optional ByVal enabledObjects As GH_Filter = GH_Filter.DontCare, Optional ByVal activeObjects As GH_Filter = GH_Filter.DontCare) As List(Of IGH_DocumentObject)
      Return FilterObjects(m_objects, selectedObjects, enabledObjects, activeObjects)
    End Function
    Public Function SelectedObjects() As List(Of IGH_DocumentObject)
      Return FilterSelected(m_objects)
    End Function
    Public ReadOnly Property SelectedCount As Integer
      Get
        Dim num_selected As Integer = 0
        For Each obj As IGH_DocumentObject In m_objects
          If (obj.Attributes.Selected) Then num_selected += 1
        Next
        Return num_selected
      End Get
    End Property
    ''' <summary>
    ''' Aligns and/or distributes the selected objects within the box around them, moving each
    ''' object's pivot by the shift of its bounds.
    ''' </summary>
    Public Sub AlignObjects(ByVal align As GUI.Alignment.GH_Align, ByVal distribute As GUI.Alignment.GH_Distribute)
      Dim objs As List(Of IGH_DocumentObject) = SelectedObjects()
      If objs.Count = 0 Then Return
      Dim boxes As New List(Of RectangleF)(objs.Count)
      For Each obj As IGH_DocumentObject In objs
        boxes.Add(obj.Attributes.Bounds)
      Next
      Dim solved As List(Of RectangleF) = New GUI.Alignment.GH_Solver(boxes).Solve(align, distribute)
      For i As Integer = 0 To objs.Count - 1
        Dim dx As Single = solved(i).X - boxes(i).X
        Dim dy As Single = solved(i).Y - boxes(i).Y
        If dx = 0 AndAlso dy = 0 Then Continue For
        objs(i).Attributes.Pivot = New PointF(objs(i).Attributes.Pivot.X + dx, objs(i).Attributes.Pivot.Y + dy)
        objs(i).Attributes.ExpireLayout()
      Next
    End Sub
    Public ReadOnly Property SelectionTopology As GH_SelectionTopology
      Get
        ' A selection of isolated objects is considered trivially convex. An empty
        ' selection is not considered particularly convex/concave, so it will be
        ' labelled 'none'.
        Dim selectionSet As New SortedDictionary(Of Guid, Boolean)
        Dim selectedCount As Integer = 0
        For Each iObj As IGH_DocumentObject In m_objects
          ' An object already reached by an earlier upstream trace is neither retraced nor
          ' counted. selectedCount can therefore come out below the real number, which is harmless
          ' because it is only compared with zero.
          If (selectionSet.ContainsKey(iObj.InstanceGuid)) Then Continue For ' Already tested.
          If (Not iObj.Attributes.Selected) Then Continue For ' Disregard unselected.
          selectedCount += 1 ' Count selected objects.

          ' Test if this is a convex or concave selection.
          ' Concave sets are found by recursing through the upstream connections of selected objects.
          ' If a chain of connections leads back to the selected objects after passing through an
          ' unselected one, then the upstream chain leads outside of the selection 'domain' and
          ' comes back in through a selected object, making it concave.
          If (IsConcaveSelection(iObj, selectionSet, iObj.Attributes.Selected)) Then Return GH_SelectionTopology.Concave
        Next

        ' If this point is reached, the selection is convex (no recursive loops exiting and
        ' re-entering through selected parts).

        ' If we've got an empty selection, the state should be labeled 'none'
        If (selectedCount = 0) Then Return GH_SelectionTopology.None

        ' The selection is convex if we've made it to this point.
        Return GH_SelectionTopology.Convex
      End Get
    End Property
    ''' <summary>
    ''' Walks upstream from one object and returns True once it reaches a selected object after
    ''' passing through an unselected one. The map holds every top-level object visited, and
    ''' SelectionTopology shares it across all selected roots, so each object is traced at most once
    ''' per query.
    ''' </summary>
    Private Function IsConcaveSelection(ByVal [object] As IGH_DocumentObject, ByVal map As SortedDictionary(Of Guid, Boolean), ByVal inSelection As Boolean) As Boolean
      ' Move up to the top-level 'root' object.
      [object] = [object].Attributes.GetTopLevel.DocObject

      Dim selected As Boolean = [object].Attributes.Selected
      If (selected AndAlso inSelection = False) Then
        ' Case I: the previous object wasn't in the selection (inSelection = False)
        '         and this is.
        '   => The chain left the selection and came back in, so this is a concave selection.
        Return True
      ElseIf (map.ContainsKey([object].InstanceGuid)) Then
        ' Case II: an infinite loop has been encountered, and a concave selection hasn't been
        '          detected. This situation only arises when traversing correctly through regions
        '          of the selection and/or regions of space outside of the selection, all of
        '          which are uninteresting. A concave selection would have broken out through
        '          Case I.
        '   => This cannot be a concave selection, because it led back in only via
        '      other selected objects.
        Return False
      End If

      ' One way or the other, toggle this object in the map.
      map.Add([object].InstanceGuid, selected)

      ' If the current object is not selected, for the following recursions, it's as
      ' though the line immediately left the selection.
      If (selected = False) Then inSelection = False

      ' For each source connection, trace upstream.
      Dim ao_list As New List(Of IGH_Attributes)
      ' The attribute tree covers the object and its child attributes, so a component's input
      ' parameters are reached here and each of their sources is traced.
      [object].Attributes.AppendToAttributeTree(ao_list)
      For Each ao As IGH_Attributes In ao_list
        Dim p As IGH_Param = TryCast(ao.DocObject, IGH_Param)
        If p IsNot Nothing AndAlso p.SourceCount <> 0 Then
          For Each src As IGH_Param In p.Sources
            ' This passes the inSelection value as it stands for this object. Once an unselected
            ' object has been passed, every path above it counts as outside the selection.
            If (IsConcaveSelection(src, map, inSelection)) Then Return True
          Next
        End If
      Next
      Return False
    End Function

    Public Function UnselectedObjects() As List(Of IGH_DocumentObject)
      Return FilterUnselected(m_objects)
    End Function

    Public Function EnabledObjects() As List(Of IGH_DocumentObject)
      Return FilterEnabled(m_objects)
    End Function
    Public Function DisabledObjects() As List(Of IGH_DocumentObject)
      Return FilterDisabled(m_objects)
    End Function


    Public Function ActiveObjects() As List(Of IGH_ActiveObject)
      Return FilterActive(m_objects)
    End Function
    Public Function InactiveObjects() As List(Of IGH_DocumentObject)
      Return FilterInactive(m_objects)
    End Function
#End Region

#Region "Search"
    ''' <summary>
    ''' Search document for a specific object.
    ''' </summary>
    ''' <param name="id">Object ID.</param>
    ''' <param name="topLevelOnly">If True, only top level objects will be searched.</param>
    ''' <returns>Object if found, Nothing if not.</returns>
    Public Function FindObject(ByVal id As Guid, ByVal topLevelOnly As Boolean) As IGH_DocumentObject
      ' During normal idle/solution updates, we don't need to cache the document. Sometimes, however it's necessary
      ' to lookup objects during an active solution. In those cases, we'll need a non-nullable cache.
      If (m_objCache Is Nothing) Then RebuildObjectTable()

      Dim [obj] As IGH_DocumentObject = Nothing
      If Not m_objCache.TryGetValue(id, [obj]) Then Return Nothing
      If Not topLevelOnly Then Return [obj]
      ' For an id that belongs to an object that is not top level, this returns Nothing rather
      ' than that object's owner.
      If Not [obj].Attributes.IsTopLevel Then Return Nothing
      Return [obj]
    End Function

    ''' <summary>
    ''' Search document for a specific object.
    ''' </summary>
    ''' <typeparam name="T">Object type.</typeparam>
    ''' <param name="id">Object ID.</param>
    ''' <param name="topLevelOnly">If True, only top level objects will be searched.</param>
    ''' <returns>Object if found, Nothing if not.</returns>
    Public Function FindObject(Of T As IGH_DocumentObject)(ByVal id As Guid, ByVal topLevelOnly As Boolean) As T
      Dim iObj As IGH_DocumentObject = FindObject(id, topLevelOnly)
      If (iObj Is Nothing) Then Return Nothing
      ' A found object of another type returns Nothing, the default for T, instead of failing on
      ' the cast.
      If (TypeOf iObj Is T) Then Return DirectCast(iObj, T)
      Return Nothing
    End Function

    Public Function FindObject(ByVal pt As PointF, ByVal radius As Single) As IGH_DocumentObject
      ' Find the topmost object whose bounds cross the search radius.
      Dim reg As New RectangleF(pt.X - radius, pt.Y - radius, 2 * radius, 2 * radius)
      ' This runs backwards, so the match latest in m_objects is returned.
      For i As Integer = m_objects.Count - 1 To 0 Step -1
        Dim io As IGH_DocumentObject = m_objects(i)
        Dim bound As RectangleF = io.Attributes.Bounds
        If io.Attributes.IsPickRegion(reg, GH_PickBox.Crossing) Then Return io
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Searches the document for a parameter.
    ''' </summary>
    ''' <param name="id">Instance GUID of parameter to look for.</param>
    ''' <returns>Parameter reference if the correct one was found, Nothing if not.</returns>
    Public Function FindParameter(ByVal id As Guid) As IGH_Param
      Dim iObj As IGH_DocumentObject = FindObject(id, False)
      If (iObj Is Nothing) Then Return Nothing
      If Not TypeOf iObj Is IGH_Param Then Return Nothing
      Return DirectCast(iObj, IGH_Param)
    End Function

    ''' <summary>
    ''' Searches the document for a component.
    ''' </summary>
    ''' <param name="id">Instance GUID of component to look for.</param>
    ''' <returns>Component reference if the correct one was found, Nothing if not.</returns>
    Public Function FindComponent(ByVal id As Guid) As IGH_Component
      Dim iObj As IGH_DocumentObject = FindObject(id, False)
      If (iObj Is Nothing) Then Return Nothing
      If Not TypeOf iObj Is IGH_Component Then Return Nothing
      Return DirectCast(iObj, IGH_Component)
    End Function

    Public Function FindComponent(ByVal pt As Point) As IGH_Component
      For i As Integer = Me.Attributes.Count - 1 To 0 Step -1
        Dim doc_object = TryCast(Me.Attributes(i).DocObject, IGH_Component)
        If (doc_object IsNot Nothing) AndAlso Me.Attributes(i).IsPickRegion(pt) Then
          Return doc_object
        End If
      Next
      Return Nothing
    End Function

    Public Function FindAttribute(ByVal pt As PointF, ByVal topLevelOnly As Boolean) As IGH_Attributes
      ' Perform two passes. First do an outside test for all but groups.
      ' Second test for interior or groups.
      Dim group_list As New List(Of Integer)
      Dim pt_point As Point = GH_Convert.ToPoint(pt)
      For i As Integer = Me.Attributes.Count - 1 To 0 Step -1
        Dim ia As IGH_Attributes = Me.Attributes(i)

        ' Groups only register second time round!
        If (TypeOf ia Is GH_GroupAttributes) Then
          ' Group indices are collected in reverse order, so the second pass also tests the latest
          ' group first.
          group_list.Add(i)
          Continue For
        End If

        ' Non-group test stage.
        If (ia.IsTopLevel) Then
          If (ia.IsPickRegion(pt)) Then Return ia

          ' Special hack for message picking because it sucks otherwise.
          Dim comp_attr As GH_ComponentAttributes = TryCast(ia, GH_ComponentAttributes)
          ' A zero height means there is no message, so the rectangle test is skipped.
          If (comp_attr IsNot Nothing) AndAlso (comp_attr.MessageRectangle.Height > 0) Then
            If (comp_attr.MessageRectangle.Contains(pt_point)) Then Return ia
          End If
        Else
          ' Nested attributes are only hit-tested when topLevelOnly is False.
          If (Not topLevelOnly) AndAlso (ia.IsPickRegion(pt)) Then Return ia
        End If

      Next

      ' Second test stage, group interior test.
      For Each index As Integer In group_list
        If (Me.Attributes(index).IsPickRegion(pt)) Then Return Me.Attributes(index)
      Next

      ' Nothing found.
      Return Nothing
    End Function

    ''' <summary>
    ''' Finds what sits under a canvas point, limited to the kinds in filter: grips first, then
    ''' object attributes, then groups. Returns Nothing when nothing of those kinds is there.
    ''' </summary>
    Public Function RelevantObjectAtPoint(ByVal pt As PointF, ByVal filter As GH_RelevantObjectFilter) As GH_RelevantObjectData
      Dim data As New GH_RelevantObjectData(pt)
      Dim inputs As Boolean = (filter And GH_RelevantObjectFilter.InputGrips) <> 0
      Dim outputs As Boolean = (filter And GH_RelevantObjectFilter.OutputGrips) <> 0
      If inputs OrElse outputs Then
        Dim grip As IGH_Attributes = FindAttributeByGrip(pt, False, inputs, outputs, 12)
        If grip IsNot Nothing Then
          Dim is_input As Boolean = inputs AndAlso grip.HasInputGrip
          If is_input AndAlso outputs AndAlso grip.HasOutputGrip Then is_input = Distance(grip.InputGrip, pt) <= Distance(grip.OutputGrip, pt)
          data.CreateGripData(grip.DocObject, is_input)
          Return data
        End If
      End If

      Dim attr As IGH_Attributes = FindAttribute(pt, False)
      If attr Is Nothing Then Return Nothing
      Dim group As GH_Group = TryCast(attr.DocObject, GH_Group)
      If group IsNot Nothing Then
        If (filter And GH_RelevantObjectFilter.Groups) = 0 Then Return Nothing
        data.CreateGroupData(group)
      Else
        If (filter And GH_RelevantObjectFilter.Attributes) = 0 Then Return Nothing
        data.CreateObjectData(attr.DocObject)
      End If
      Return data
    End Function

    ''' <summary>
    ''' Searches the document for a component's attributes by the component's instance GUID.
    ''' </summary>
    ''' <param name="id">Instance GUID of component to look for.</param>
    ''' <returns>Attributes for the component, if found, Nothing if not.</returns>
    Public Function FindAttribute(ByVal id As Guid) As IGH_Attributes
      Dim iObj As IGH_DocumentObject = FindObject(id, False)
      If (iObj Is Nothing) Then Return Nothing
      Return iObj.Attributes
    End Function

    <Obsolete("Use FindAttributeByGrip(PointF, bool, SearchRadius) instead!")>
    Public Function FindAttributeByGrip(ByVal pt As PointF, ByVal bLimitToOutside As Boolean) As IGH_Attributes
      Return FindAttributeByGrip(pt, bLimitToOutside, True, True, 12)
    End Function

    Public Function FindAttributeByGrip(ByVal pt As PointF, ByVal bLimitToOutside As Boolean, Optional ByVal SearchRadius As Integer = 12) As IGH_Attributes
      Return FindAttributeByGrip(pt, bLimitToOutside, True, True, SearchRadius)
    End Function

    ''' <summary>
    ''' Returns the parameter whose input or output grip is nearest to pt, within SearchRadius. With
    ''' bLimitToOutside, an input grip must lie right of pt and an output grip left of it. On equal
    ''' distances the strict comparison keeps the one found first, which is the higher index.
    ''' </summary>
    Public Function FindAttributeByGrip(ByVal pt As PointF, ByVal bLimitToOutside As Boolean, ByVal bIncludeInputs As Boolean, ByVal bIncludeOutputs As Boolean, Optional ByVal SearchRadius As Integer = 12) As IGH_Attributes
      Dim minindex As Integer = -1, min As Double = Double.MaxValue
      For i As Integer = AttributeCount - 1 To 0 Step -1
        Dim item As IGH_Attributes = Attributes(i)
        If TypeOf item.DocObject Is IGH_Param Then
          ' Placeholder parameters never take part in grip picking.
          If TypeOf item.DocObject Is GH_PlaceholderParameter Then
            Continue For
          End If

          If bIncludeInputs AndAlso item.HasInputGrip Then
            If (Not bLimitToOutside) OrElse item.InputGrip.X > pt.X Then
              Dim inputDist As Double = Distance(item.InputGrip, pt)
              If (inputDist < min) Then
                min = inputDist
                minindex = i
              End If
            End If
          End If

          If bIncludeOutputs AndAlso item.HasOutputGrip Then
            ' This skips only the output grip of this item. Its input grip has already been
            ' considered.
            If bLimitToOutside AndAlso Not (item.OutputGrip.X < pt.X) Then Continue For
            Dim outputDist As Double = Distance(item.OutputGrip, pt)
            If (outputDist < min) Then
              min = outputDist
              minindex = i
            End If
          End If
        End If
      Next
      ' If no grip qualified, min is still Double.MaxValue and fails this test, so minindex = -1
      ' is never used.
      If min > SearchRadius Then
        Return Nothing
      End If
      Return Attributes(minindex)
    End Function

    Public Function FindFloatingParameter(ByVal pt As Point) As IGH_Param
      For i As Integer = Me.Objects.Count - 1 To 0 Step -1
        Dim p As IGH_Param = TryCast(Me.Objects(i), IGH_Param)
        If (p IsNot Nothing) AndAlso Me.Objects(i).Attributes.IsPickRegion(pt) Then
          Return p
        End If
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Only parameters owned by components are tested. The first component hit from the end of
    ''' Objects wins.
    ''' </summary>
    Public Function FindOutputParameter(ByVal pt As Point) As IGH_Param
      For i As Integer = Objects.Count - 1 To 0 Step -1

        Dim comp As IGH_Component = TryCast(Objects(i), IGH_Component)
        If (comp IsNot Nothing) Then
          ' Is the point within one of the component's output parameters?
          For Each param As IGH_Param In comp.Params.Output
            If (param.Attributes.IsPickRegion(pt)) Then Return param
          Next
        End If
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Search for an input parameter under a certain point.
    ''' </summary>
    ''' <param name="pt">Point to check for.</param>
    ''' <returns>Input parameter if successful, Nothing if failed.</returns>
    Public Function FindInputParameter(ByVal pt As Point) As IGH_Param
      For i As Integer = Objects.Count - 1 To 0 Step -1

        Dim comp As IGH_Component = TryCast(Objects(i), IGH_Component)
        If (comp IsNot Nothing) Then
          ' Is the point within one of the component's input parameters?
          For Each param As IGH_Param In comp.Params.Input
            If (param.Attributes.IsPickRegion(pt)) Then Return param
          Next
        End If
      Next
      Return Nothing
    End Function
#End Region

#Region "Graph search"

    Public Function FindAllDownstreamObjects(ByVal from As IGH_ActiveObject) As List(Of IGH_ActiveObject)
      Return FindAllDownstreamObjects(from, AddressOf NullFilter)
    End Function
    Public Function FindAllDownstreamObjects(ByVal from As IGH_ActiveObject, ByVal filter As GH_ActiveObjectFilter) As List(Of IGH_ActiveObject)
      Dim src_list As New List(Of IGH_ActiveObject)
      src_list.Add(from)
      Return FindAllDownstreamObjects(src_list, filter)
    End Function
    Public Function FindAllDownstreamObjects(ByVal from As List(Of IGH_ActiveObject)) As List(Of IGH_ActiveObject)
      Return FindAllDownstreamObjects(from, AddressOf NullFilter)
    End Function
    ''' <summary>
    ''' The starting objects are listed only if they are reached again downstream. A component
    ''' contributes its output parameters as starting points. Other object kinds are ignored.
    ''' </summary>
    Public Function FindAllDownstreamObjects(ByVal from As List(Of IGH_ActiveObject), ByVal filter As GH_ActiveObjectFilter) As List(Of IGH_ActiveObject)
      'Is slow, but works... for now :@
      Dim all_objects As List(Of IGH_ActiveObject) = ActiveObjects()
      Dim src_list As New List(Of IGH_Param)

      For Each iObj As IGH_ActiveObject In from
        If TypeOf iObj Is IGH_Param Then
          src_list.Add(DirectCast(iObj, IGH_Param))
        ElseIf TypeOf iObj Is IGH_Component Then
          Dim comp As IGH_Component = DirectCast(iObj, IGH_Component)
          For Each src_param As IGH_Param In comp.Params.Output
            src_list.Add(src_param)
          Next
        End If
      Next

      Dim dst_list As New List(Of IGH_ActiveObject)

      For Each src_param As IGH_Param In src_list
        RecurseDownStreamObjects(src_param, dst_list, filter)
      Next
      Return dst_list
    End Function

    Private Sub RecurseDownStreamObjects(ByVal source As IGH_Param, ByVal d_list As List(Of IGH_ActiveObject))
      RecurseDownStreamObjects(source, d_list, AddressOf NullFilter)
    End Sub
    ''' <summary>
    ''' A floating recipient is added itself and traced further. An input recipient resolves to its
    ''' owning component, which is added and traced through its outputs. The Contains checks stop
    ''' cycles, and each check is linear in the list size.
    ''' </summary>
    Private Sub RecurseDownStreamObjects(ByVal source As IGH_Param, ByVal d_list As List(Of IGH_ActiveObject), ByVal filter As GH_ActiveObjectFilter)
      For Each recipient As IGH_Param In source.Recipients
        Select Case recipient.Kind
          Case GH_ParamKind.floating
            'We're at a value list.

            'Don't recurse our way into an infinite loop :@
            If Not (d_list.Contains(recipient)) AndAlso filter.Invoke(recipient) Then
              d_list.Add(recipient)

              'Don't forget to recurse further down.
              RecurseDownStreamObjects(recipient, d_list, filter)
            End If

          Case GH_ParamKind.input

            Dim obj As IGH_DocumentObject = recipient.Attributes.GetTopLevel.DocObject
            If (TypeOf obj Is IGH_Component) Then
              Dim comp As IGH_Component = DirectCast(obj, IGH_Component)

              'Don't think into loops.
              If (Not d_list.Contains(comp)) AndAlso filter.Invoke(comp) Then
                d_list.Add(comp)
                'Recurse through outputs.
                For Each dst_param As IGH_Param In comp.Params.Output
                  RecurseDownStreamObjects(dst_param, d_list, filter)
                Next
              End If
            End If
        End Select
      Next
    End Sub
#End Region

    Public Function BoundingBox(Optional ByVal limitToSelection As Boolean = False) As RectangleF
      If AttributeCount = 0 Then Return RectangleF.Empty
      ' A NaN X marks "no rectangle yet". It stays NaN when limitToSelection is set and nothing is
      ' selected, which returns Empty.
      Dim bounds As New RectangleF(Single.NaN, Single.NaN, Single.NaN, Single.NaN)
      For Each item As IGH_Attributes In Attributes
        If limitToSelection AndAlso (Not item.Selected) Then Continue For
        If Single.IsNaN(bounds.X) Then
          bounds = item.Bounds
        Else
          bounds = RectangleF.Union(bounds, item.Bounds)
        End If
      Next
      If Single.IsNaN(bounds.X) Then Return RectangleF.Empty
      Return bounds
    End Function

    ''' <summary>
    ''' A NaN coordinate returns Double.MaxValue, so that grip never wins a nearest search. For
    ''' example, (10,0) and (13,4) are 5 apart, which falls within the default radius of 12.
    ''' </summary>
    Private Function Distance(ByVal A As PointF, ByVal B As PointF) As Double
      ' Sanity check.
      If Single.IsNaN(A.X) OrElse Single.IsNaN(B.X) OrElse Single.IsNaN(A.Y) OrElse Single.IsNaN(B.Y) Then
        Return Double.MaxValue
      End If

      Return Math.Sqrt((Math.Pow(CDbl(A.X - B.X), 2)) + (Math.Pow(CDbl(A.Y - B.Y), 2)))
    End Function

    Public Sub AutoLayoutComponents(ByVal limitToSelection As Boolean)
      If limitToSelection Then
        AutoLayoutComponents(SelectedObjects())
      Else
        AutoLayoutComponents(Objects)
      End If
    End Sub

    Private Sub AutoLayoutComponents(ByVal objects As IList(Of IGH_DocumentObject))
      Dim nodes As New List(Of LayoutNode)(objects.Count)
      For Each obj As IGH_ActiveObject In objects.OfType(Of IGH_ActiveObject)()
        nodes.Add(New LayoutNode(obj))
      Next

      ' Only active objects take part, and with fewer than two of them there is nothing to
      ' arrange.
      If nodes.Count < 2 Then Return

      For i As Integer = 0 To nodes.Count - 1
        For j As Integer = 0 To nodes.Count - 1
          If j <> i Then
            ' If i depends on j, i becomes a child of j and stops being a root. Only dependencies
            ' inside this set matter. If every node depends on another in the set, there are no
            ' roots and nothing moves.
            If Not nodes(i).DocObject.DependsOn(nodes(j).DocObject) Then Continue For
            nodes(j).Children.Add(nodes(i))
            nodes(i).IsRoot = False
          End If
        Next
      Next

      Dim root_nodes As New List(Of LayoutNode)
      For Each node As LayoutNode In nodes
        If node.IsRoot Then root_nodes.Add(node)
      Next

      Dim padding As Integer = 40
      Do
        Dim moved As New HashSet(Of Guid)
        Dim next_round As New List(Of LayoutNode)
        For Each node As LayoutNode In root_nodes
          Dim b1 As RectangleF = node.Bounds
          ' Each child's left edge is placed padding units past its parent's right edge. For
          ' example, a parent with Right 200 puts the child's Left at 240, so a child at Left 180
          ' gets a delta of 60. Convert.ToInt32 rounds halves to even.
          Dim right As Integer = Convert.ToInt32(b1.Right + padding)
          For Each child As LayoutNode In node.Children
            Dim b2 As RectangleF = child.Bounds
            Dim left As Integer = Convert.ToInt32(b2.Left)
            ' On its first visit a child is snapped to exactly right, which can also move it
            ' leftwards. After that it is only pushed right, and only when it sits closer than the
            ' padding.
            If left > right AndAlso child.AdjustedX Then Continue For
            child.AdjustedX = True
            If left <> right Then
              ' We've moved this child, however we haven't assessed what it may overlap.
              ' Make sure to iterate again for this node.
              If Not moved.Contains(child.Id) Then
                next_round.Add(child)
                moved.Add(child.Id)
              End If

              Dim delta As Integer = right - left
              Dim pivot As PointF = child.DocObject.Attributes.Pivot
              Dim bounds As RectangleF = child.Bounds
              pivot.X += delta
              bounds.Offset(delta, 0.0F)
              ' The node keeps its own offset copy of the bounds, because the attributes' layout
              ' has just been expired. Later checks in this run read node.Bounds.
              child.Bounds = bounds
              ' GH_Convert.ToPoint turns the pivot into integer coordinates, so it snaps to whole
              ' units.
              child.DocObject.Attributes.Pivot = GH_Convert.ToPoint(pivot)
              child.DocObject.Attributes.ExpireLayout()
            End If
          Next
        Next

        If next_round.Count = 0 Then
          Exit Do
        Else
          root_nodes = next_round
        End If
      Loop
    End Sub

    Private Function MoveBoxes(ByVal boxes As List(Of Rectangle)) As Boolean
      Dim anySecondChance As New List(Of Integer)
      Dim moved As Boolean = False

      For i As Integer = 0 To boxes.Count - 2
        For j As Integer = i + 1 To boxes.Count - 1
          Dim ibox As Rectangle = boxes(i)
          Dim jbox As Rectangle = boxes(j)
          Dim intersect As Rectangle = Rectangle.Intersect(ibox, jbox)

          If (intersect.IsEmpty) Then Continue For
          Dim ipos As Integer = Convert.ToInt32(0.5 * ibox.Top + 0.5 * ibox.Bottom)
          Dim jpos As Integer = Convert.ToInt32(0.5 * jbox.Top + 0.5 * jbox.Bottom)
        Next
      Next
      Return moved
    End Function

#End Region

  End Class
End Namespace
