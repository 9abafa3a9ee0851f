' Rewires Grasshopper parameters and components when one object takes another's place. The
' MigrateSources and MigrateRecipients overloads move wires by editing both ends: the Sources list
' of the receiving parameter and the Recipients list of each upstream parameter. The
' Migrate*Parameters overloads move parameter objects, with their wires, from one component into
' chosen slots of another. The Replace*Parameters routines move all of a component's inputs or
' outputs at once. SwapComponents builds on Replace*Parameters: it moves the parameters into a
' fresh component, then puts that component into the old one's slot in the document's object list.
Namespace Grasshopper.Kernel
  Public Class GH_UpgradeUtil
    ''' <summary>
    ''' Moves every incoming wire of from onto [to], first discarding whatever sources [to] already
    ''' had, and returns how many wires were moved.
    ''' </summary>
    Public Shared Function MigrateSources(ByVal from As IGH_Param, ByVal [to] As IGH_Param) As Integer
      [to].RemoveAllSources()
      ' A snapshot is taken so the count returned below still reflects the original sources after
      ' from.RemoveAllSources clears them at the end.
      Dim sourceList As New List(Of IGH_Param)(from.Sources)
      For Each current As IGH_Param In sourceList
        [to].Sources.Add(current)
        ' Keeps the upstream parameter's Recipients order: [to] takes from's position when from is
        ' listed and is appended otherwise, so recipients {A, from, B} become {A, to, B}.
        Dim recipientIndex As Integer = current.Recipients.IndexOf(from)
        If recipientIndex < 0 Then
          current.Recipients.Add([to])
        Else
          current.Recipients(recipientIndex) = [to]
        End If
      Next
      from.RemoveAllSources()
      Return sourceList.Count
    End Function

    ''' <summary>
    ''' Makes sources the complete source list of target. Target is added to a source's Recipients
    ''' only when not already there, so it is never listed twice on that side. The count is read
    ''' from target.Sources after the loop.
    ''' </summary>
    Public Shared Function MigrateSources(ByVal sources As IEnumerable(Of IGH_Param), ByVal target As IGH_Param) As Integer
      target.RemoveAllSources()
      For Each source As IGH_Param In sources
        target.Sources.Add(source)
        If (source.Recipients.IndexOf(target) < 0) Then
          source.Recipients.Add(target)
        End If
      Next
      Return target.Sources.Count
    End Function

    ''' <summary>
    ''' Hands every outgoing wire of from to [to], after first detaching [to] from all of its own
    ''' current recipients.
    ''' </summary>
    Public Shared Function MigrateRecipients(ByVal from As IGH_Param, ByVal [to] As IGH_Param) As Integer
      ' Walks backwards so that, if RemoveSource also drops the entry from [to].Recipients, the
      ' indices still to visit stay valid.
      Dim i As Integer = [to].Recipients.Count - 1
      While (i >= 0)
        [to].Recipients(i).RemoveSource([to])
        i -= 1
      End While

      ' Copied because ReplaceSource edits each recipient's wiring while the loop runs, which may
      ' change from.Recipients.
      Dim recipientList As New List(Of IGH_Param)(from.Recipients)
      For Each recipient As IGH_Param In recipientList
        recipient.ReplaceSource(from, [to])
      Next
      Return recipientList.Count
    End Function

    ''' <summary>
    ''' Unlike the other overloads, nothing is cleared first. The return value is target's full
    ''' recipient count read after the loop, so recipients it had before are counted too.
    ''' </summary>
    Public Shared Function MigrateRecipients(ByVal recipients As IEnumerable(Of IGH_Param), ByVal target As IGH_Param) As Integer
      For Each recipient As IGH_Param In recipients
        recipient.AddSource(target)
      Next
      Return target.Recipients.Count
    End Function

    ''' <summary>
    ''' Requires both components to have the same number of inputs, then pairs them by position.
    ''' </summary>
    Public Shared Function MigrateInputParameters(ByVal source As IGH_Component, ByVal target As IGH_Component) As Boolean
      If (source Is Nothing) Then
        Throw New ArgumentNullException("source")
      End If
      If (target Is Nothing) Then
        Throw New ArgumentNullException("target")
      End If
      If (source.Params.Input.Count <> target.Params.Input.Count) Then
        Throw New ArgumentException("source and target must have same number of input params.")
      End If
      ' With three inputs, indices is {0, 1, 2} and is passed as both maps, so source input i
      ' replaces target input i; with no inputs both arrays are empty and the call just returns
      ' True.
      Dim indices As Integer() = New Integer(source.Params.Input.Count - 1) {}
      Dim lastIndex As Integer = (indices.Length - 1)
      For i As Integer = 0 To lastIndex
        indices(i) = i
      Next
      Return GH_UpgradeUtil.MigrateInputParameters(source, target, indices, indices)
    End Function

    ''' <summary>
    ''' Pair i moves source input index0(i) into target slot index1(i), replacing the parameter that
    ''' was there; target inputs not named in index1 are left alone. For example, index0 = {2, 0}
    ''' and index1 = {0, 1} moves source input 2 into target slot 0 and source input 0 into slot 1.
    ''' Returns True or throws.
    ''' </summary>
    Public Shared Function MigrateInputParameters(ByVal source As IGH_Component, ByVal target As IGH_Component, ByVal index0 As Integer(), ByVal index1 As Integer()) As Boolean
      If (source Is Nothing) Then
        Throw New ArgumentNullException("source")
      End If
      If (target Is Nothing) Then
        Throw New ArgumentNullException("target")
      End If
      If (index0 Is Nothing) Then
        Throw New ArgumentNullException("index0")
      End If
      If (index1 Is Nothing) Then
        Throw New ArgumentNullException("index1")
      End If
      If (index0.Length <> index1.Length) Then
        Throw New ArgumentException("index0 and index1 must have the same size")
      End If
      Dim usedSource As New List(Of Integer)(index0.Length)
      Dim usedTarget As New List(Of Integer)(index1.Length)
      ' Snapshots are taken before anything is unregistered, so every index refers to the original
      ' layout even as Params.Input changes during the loop.
      Dim sourceParams As New List(Of IGH_Param)(source.Params.Input)
      Dim targetParams As New List(Of IGH_Param)(target.Params.Input)
      Dim lastIndex As Integer = (index0.Length - 1)
      For i As Integer = 0 To lastIndex
        Dim sourceIndex As Integer = index0(i)
        Dim targetIndex As Integer = index1(i)
        ' Each pair is validated inside the loop, so an exception at pair k leaves the pairs
        ' before k already moved.
        If (sourceIndex < 0) Then
          Throw New IndexOutOfRangeException("index0 contains indices that are too small")
        End If
        If (targetIndex < 0) Then
          Throw New IndexOutOfRangeException("index1 contains indices that are too small")
        End If
        If (sourceIndex >= sourceParams.Count) Then
          Throw New IndexOutOfRangeException("index0 contains indices that are too large")
        End If
        If (targetIndex >= targetParams.Count) Then
          Throw New IndexOutOfRangeException("index1 contains indices that are too large")
        End If
        ' Rejecting repeats stops one parameter being moved twice or one slot being filled twice.
        If (usedSource.Contains(sourceIndex)) Then
          Throw New ArgumentException("You can only use any source index once")
        End If
        If (usedTarget.Contains(targetIndex)) Then
          Throw New ArgumentException("You can only use any target index once")
        End If
        usedSource.Add(sourceIndex)
        usedTarget.Add(targetIndex)
        Dim sourceParam As IGH_Param = sourceParams(sourceIndex)
        Dim targetParam As IGH_Param = targetParams(targetIndex)
        ' The source's parameter is unregistered with False and the replaced target parameter with
        ' True. The moved parameter is then inserted at targetIndex, so it lands where the one it
        ' replaces was.
        source.Params.UnregisterInputParameter(sourceParam, False)
        target.Params.UnregisterInputParameter(targetParam, True)
        target.Params.RegisterInputParam(sourceParam, targetIndex)
      Next
      Return True
    End Function

    ''' <summary>
    ''' Output counterpart of MigrateInputParameters, with the same equal-count requirement and
    ''' identity mapping.
    ''' </summary>
    Public Shared Function MigrateOutputParameters(ByVal source As IGH_Component, ByVal target As IGH_Component) As Boolean
      If (source Is Nothing) Then
        Throw New ArgumentNullException("source")
      End If
      If (target Is Nothing) Then
        Throw New ArgumentNullException("target")
      End If
      If (source.Params.Output.Count <> target.Params.Output.Count) Then
        Throw New ArgumentException("source and target must have same number of output params.")
      End If
      Dim indices As Integer() = New Integer(source.Params.Output.Count - 1) {}
      Dim lastIndex As Integer = (indices.Length - 1)
      For i As Integer = 0 To lastIndex
        indices(i) = i
      Next
      Return GH_UpgradeUtil.MigrateOutputParameters(source, target, indices, indices)
    End Function

    ''' <summary>
    ''' Same rules as the input overload, applied to Params.Output: indices refer to the snapshots
    ''' below, every pair is checked as it is reached, and each moved output is inserted at its
    ''' target slot.
    ''' </summary>
    Public Shared Function MigrateOutputParameters(ByVal source As IGH_Component, ByVal target As IGH_Component, ByVal index0 As Integer(), ByVal index1 As Integer()) As Boolean
      If (source Is Nothing) Then
        Throw New ArgumentNullException("source")
      End If
      If (target Is Nothing) Then
        Throw New ArgumentNullException("target")
      End If
      If (index0 Is Nothing) Then
        Throw New ArgumentNullException("index0")
      End If
      If (index1 Is Nothing) Then
        Throw New ArgumentNullException("index1")
      End If
      If (index0.Length <> index1.Length) Then
        Throw New ArgumentException("index0 and index1 must have the same size")
      End If
      Dim usedSource As New List(Of Integer)(index0.Length)
      Dim usedTarget As New List(Of Integer)(index1.Length)
      Dim sourceParams As New List(Of IGH_Param)(source.Params.Output)
      Dim targetParams As New List(Of IGH_Param)(target.Params.Output)
      Dim lastIndex As Integer = (index0.Length - 1)
      For i As Integer = 0 To lastIndex
        Dim sourceIndex As Integer = index0(i)
        Dim targetIndex As Integer = index1(i)
        If (sourceIndex < 0) Then
          Throw New IndexOutOfRangeException("index0 contains indices that are too small")
        End If
        If (targetIndex < 0) Then
          Throw New IndexOutOfRangeException("index1 contains indices that are too small")
        End If
        If (sourceIndex >= sourceParams.Count) Then
          Throw New IndexOutOfRangeException("index0 contains indices that are too large")
        End If
        If (targetIndex >= targetParams.Count) Then
          Throw New IndexOutOfRangeException("index1 contains indices that are too large")
        End If
        If (usedSource.Contains(sourceIndex)) Then
          Throw New ArgumentException("You can only use any source index once")
        End If
        If (usedTarget.Contains(targetIndex)) Then
          Throw New ArgumentException("You can only use any target index once")
        End If
        usedSource.Add(sourceIndex)
        usedTarget.Add(targetIndex)
        Dim sourceParam As IGH_Param = sourceParams(sourceIndex)
        Dim targetParam As IGH_Param = targetParams(targetIndex)
        source.Params.UnregisterOutputParameter(sourceParam, False)
        target.Params.UnregisterOutputParameter(targetParam, True)
        target.Params.RegisterOutputParam(sourceParam, targetIndex)
      Next
      Return True
    End Function

    ''' <summary>
    ''' Replaces every input of target with the inputs of source, which is left with none; no null
    ''' checks are made.
    ''' </summary>
    Public Shared Sub ReplaceInputParameters(ByVal source As IGH_Component, ByVal target As IGH_Component)
      Dim targetLast As Integer = (target.Params.Input.Count - 1)
      ' The count is fixed before the loop and Input(0) is taken on each pass, so the current
      ' first input is removed every time rather than indexing into a list that shrinks.
      For i As Integer = 0 To targetLast
        target.Params.UnregisterInputParameter(target.Params.Input(0), True)
      Next
      Dim sourceLast As Integer = (source.Params.Input.Count - 1)
      For j As Integer = 0 To sourceLast
        ' Parameters are appended without an index in source order, so target ends with the same
        ' input order source had.
        Dim param As IGH_Param = source.Params.Input(0)
        source.Params.UnregisterInputParameter(param, False)
        target.Params.RegisterInputParam(param)
      Next
    End Sub

    ''' <summary>
    ''' Output counterpart of ReplaceInputParameters, with the same fixed count and always-first
    ''' removal.
    ''' </summary>
    Public Shared Sub ReplaceOutputParameters(ByVal source As IGH_Component, ByVal target As IGH_Component)
      Dim targetLast As Integer = (target.Params.Output.Count - 1)
      For i As Integer = 0 To targetLast
        target.Params.UnregisterOutputParameter(target.Params.Output(0), True)
      Next
      Dim sourceLast As Integer = (source.Params.Output.Count - 1)
      For j As Integer = 0 To sourceLast
        Dim param As IGH_Param = source.Params.Output(0)
        source.Params.UnregisterOutputParameter(param, False)
        target.Params.RegisterOutputParam(param)
      Next
    End Sub

    ''' <summary>
    ''' Swaps in a new component created from its Guid, migrating parameters by default.
    ''' </summary>
    Public Shared Function SwapComponents(ByVal oldComponent As IGH_Component, ByVal newComponentGuid As Guid) As IGH_Component
      Return GH_UpgradeUtil.SwapComponents(oldComponent, newComponentGuid, True)
    End Function

    ''' <summary>
    ''' Returns the newly created component once it sits in the document. Returns Nothing when the
    ''' Guid emits no object, or an object that is not an IGH_Component.
    ''' </summary>
    Public Shared Function SwapComponents(ByVal oldComponent As IGH_Component, ByVal newComponentGuid As Guid, ByVal migrateParameters As Boolean) As IGH_Component
      Dim docObj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(newComponentGuid)
      If (docObj Is Nothing) Then
        Return Nothing
      End If
      If Not TypeOf docObj Is IGH_Component Then
        Return Nothing
      End If
      Dim source As IGH_Component = DirectCast(docObj, IGH_Component)
      If (GH_UpgradeUtil.SwapComponents(oldComponent, source, migrateParameters)) Then
        Return source
      End If
      Return Nothing
    End Function

    Public Shared Function SwapComponents(ByVal oldComponent As IGH_Component, ByVal newComponent As IGH_Component) As Boolean
      Return GH_UpgradeUtil.SwapComponents(oldComponent, newComponent, True)
    End Function

    ''' <summary>
    ''' Puts newComponent in oldComponent's place in the document. oldComponent must already be in a
    ''' document and newComponent must not be; both checks throw InvalidOperationException. Returns
    ''' True or throws.
    ''' </summary>
    Public Shared Function SwapComponents(ByVal oldComponent As IGH_Component, ByVal newComponent As IGH_Component, ByVal migrateParameters As Boolean) As Boolean
      If (oldComponent Is Nothing) Then
        Throw New ArgumentNullException("oldComponent")
      End If
      If (newComponent Is Nothing) Then
        Throw New ArgumentNullException("newComponent")
      End If
      Dim doc As GH_Document = oldComponent.OnPingDocument()
      If (doc Is Nothing) Then
        Throw New InvalidOperationException("oldComponent must be part of a GH_Document already")
      End If
      If (newComponent.OnPingDocument() IsNot Nothing) Then
        Throw New InvalidOperationException("newComponent may not be part of a GH_Document yet")
      End If
      ' The position is captured before removal so the new component can be inserted at the same
      ' index, keeping the object order.
      Dim objectIndex As Integer = doc.Objects.IndexOf(oldComponent)
      If (objectIndex < 0) Then
        Throw New InvalidOperationException("oldComponent must be part of a GH_Document already")
      End If
      newComponent.NickName = oldComponent.NickName
      ' Without migration, newComponent keeps its own parameters and none of oldComponent's wiring
      ' is moved by this method.
      If (migrateParameters) Then
        GH_UpgradeUtil.ReplaceInputParameters(oldComponent, newComponent)
        GH_UpgradeUtil.ReplaceOutputParameters(oldComponent, newComponent)
        ' Variable-parameter components get a VariableParameterMaintenance pass after receiving
        ' parameters they did not create themselves.
        If (TypeOf newComponent Is IGH_VariableParameterComponent) Then
          DirectCast(newComponent, IGH_VariableParameterComponent).VariableParameterMaintenance()
        End If
      End If
      ' The attributes made by the component's constructor stay (the moved parameters were linked
      ' to them as they registered); the layout is expired so it is rebuilt around them.
      newComponent.Attributes.Pivot = oldComponent.Attributes.Pivot
      newComponent.Attributes.ExpireLayout()
      ' Both caches are dropped before the object list changes.
      doc.DestroyAttributeCache()
      doc.DestroyObjectTable()
      doc.RemoveObject(oldComponent, False)
      ' For example, oldComponent at index 4 is removed, the later objects shift down, and
      ' newComponent is inserted at 4 so it takes the same slot.
      doc.AddObject(newComponent, False, objectIndex)
      Return True
    End Function

    Public Sub New()
    End Sub
  End Class
End Namespace
