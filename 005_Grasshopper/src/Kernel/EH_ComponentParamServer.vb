' Keeps a component's ordered input and output parameter lists and keeps each parameter's
' attributes parented to the owner's attributes. Parameters are added and removed through the
' Register and Unregister methods, and every parameter that leaves a list has its connections
' severed. EmitSyncObject takes a snapshot before a bulk change, and Sync afterwards detaches
' every snapshot parameter no longer present. Write and Read store each parameter in an indexed
' chunk; for variable-parameter owners they first rebuild the list sizes and parameter types, so
' that the indexed chunks line up.
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Plugin

Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types

Namespace Grasshopper.Kernel
''' <summary>
''' This class will purposefully be minimalistic in terms of how much it tries to help define Parameters.
''' Ownerships will not be transfered, we only maintain a list of owned params. Auto repair will simply
''' compare the internal state and if need be will call one of the Owner's interfaces to relink information if needed.
''' </summary>
Public Partial Class EH_ComponentParamServer
  Implements GH_ISerializable

#Region "INTERFACE"
  ''' <summary>
  ''' Owning component; every attribute repair reads Owner.Attributes, so it must be set before any
  ''' parameter is registered.
  ''' </summary>
  Protected m_owner As IEH_Component
  ''' <summary>
  ''' Input list; its order is both the index used by IndexOfInputParam and the chunk index used by
  ''' Write and Read.
  ''' </summary>
  Protected m_in As New List(Of IEH_Param)
  Protected m_out As New List(Of IEH_Param)

  Public Sub New(comp_owner As IEH_Component)
    m_owner = comp_owner
    ' A null owner is only reported through ASSERT_Util here and is still stored.
    If (m_owner Is Nothing) Then ASSERT_Util.ASSERT(New Guid("{F912D5AC-B6DA-48c2-A07B-ACA7A68B1D1E}"), "Cannot constuct an EH_ComponentParamServer with a null reference")
  End Sub

  Public ReadOnly Property Owner As IEH_Component
    Get
      Return m_owner
    End Get
  End Property
    
  Public Property Input As List(Of IEH_Param)
    Get
      Return m_in
    End Get
    Set(value As List(Of IEH_Param))
      If (value Is Nothing) Then Throw New ArgumentNullException("Input list cannot be null")
      ' Parameters missing from the new list have their connections severed before the swap;
      ' parameters kept in both lists keep their wires. The passed list object itself becomes the
      ' backing list.
      For Each param In m_in
        If (Not value.Contains(param)) Then
          param.SeverAllConnections()
        End If
      Next
      m_in = value
      ' Re-parents the attributes of every parameter in the new list, including ones that were
      ' already present.
      RepairParamAttributes(Input)
    End Set
  End Property

  Public Property Output As List(Of IEH_Param)
    Get
      Return m_out
    End Get
    Set(value As List(Of IEH_Param))
      If (value Is Nothing) Then Throw New ArgumentNullException("Output list cannot be null")
      ' Same rule as the Input setter: only outgoing parameters are severed.
      For Each param In m_out
        If (Not value.Contains(param)) Then
          param.SeverAllConnections()
        End If
      Next

      m_out = value
      RepairParamAttributes(Output)
    End Set
  End Property

  Public Default ReadOnly Property AccessCount(access_mask As EH_ParamAccess) As Integer
    Get
      Dim count = 0
      For Each iParam In m_in
        ' Counts an input only when every bit of its Access is inside the mask, so a mask of list
        ' Or tree skips item inputs.
        If (iParam.Access And access_mask) = iParam.Access Then count += 1
      Next
      Return count
    End Get
  End Property

  Public ReadOnly Property OnlyTreeAndListParameters As Boolean
    Get
      For Each iParam In m_in
        ' An empty input list yields True.
        If (iParam.Access = EH_ParamAccess.item) Then Return False
      Next
      Return True
    End Get
  End Property

  Public ReadOnly Property OnlyTreeParameters As Boolean
    Get
      For Each iParam In m_in
        ' An empty input list yields True.
        If (iParam.Access <> EH_ParamAccess.tree) Then Return False
      Next
      Return True
    End Get
  End Property

  Public Sub Clear()
    ' Works on a copy because the Unregister calls remove from m_in and m_out, and removing from a
    ' list inside For Each over that same list would throw.
    Dim in_clear = New List(Of IEH_Param)
    in_clear.AddRange(m_in)

    For Each old In in_clear
      UnregisterInputParameter(old)
    Next

    Dim out_clear = New List(Of IEH_Param)
    out_clear.AddRange(m_out)
    For Each old In out_clear
      UnregisterOutputParameter(old)
    Next
  End Sub

  Public Sub RepairParamAssociations()
    RepairParamAttributes(Input)
    RepairParamAttributes(Output)
  End Sub

  Private Sub RepairParamAttributes(param_list As List(Of IEH_Param))
    For Each iParam In param_list
      RepairParamAttributes(iParam)
    Next
  End Sub

  Private Sub RepairParamAttributes(param As IEH_Param)
    ' Three cases: no attributes gets new linked attributes; existing linked attributes are only
    ' re-parented, which keeps their state; any other attribute type is replaced.
    If (param.Attributes Is Nothing) Then
      param.UpdateAttributes(New EH_LinkedParamAttributes(param, Owner.Attributes))
    Else
      If TypeOf param.Attributes Is EH_LinkedParamAttributes Then
        Dim param_attributes = DirectCast(param.Attributes, EH_LinkedParamAttributes)
        param_attributes.Parent = Owner.Attributes
      Else
        param.UpdateAttributes(New EH_LinkedParamAttributes(param, Owner.Attributes))
      End If
    End If
  End Sub

  Public Function UnregisterParameter(iParam As IEH_Param) As Boolean
    ' Input is tried first; a parameter is removed from at most one side per call.
    If (UnregisterInputParameter(iParam)) Then Return True
    If (UnregisterOutputParameter(iParam)) Then Return True
    Return False
  End Function

  Public Function UnregisterInputParameter(iParam As IEH_Param) As Boolean
    If Not (m_in.Contains(iParam)) Then Return False
    m_in.Remove(iParam)
    ' Detaches the parameter completely: no wires and no parent attributes. The caller then owns
    ' it.
    iParam.SeverAllConnections()
    If (iParam.Attributes IsNot Nothing) Then
      iParam.Attributes.Parent = Nothing
    End If
    Return True
  End Function

  Public Function UnregisterOutputParameter(iParam As IEH_Param) As Boolean
    If Not (m_out.Contains(iParam)) Then Return False
    m_out.Remove(iParam)
    iParam.SeverAllConnections()
    If (iParam.Attributes IsNot Nothing) Then
      iParam.Attributes.Parent = Nothing
    End If
    Return True
  End Function

  Public Function RegisterInputParam(new_param As IEH_Param) As Boolean
    ' Integer.MaxValue is clamped down to Count, so this overload appends.
    Return RegisterInputParam(new_param, Integer.MaxValue)
  End Function

  Public Function RegisterInputParam(new_param As IEH_Param, at_index As Integer) As Boolean
    ' A parameter already in the inputs returns True without being moved to at_index.
    If (m_in.Contains(new_param)) Then Return True
    ' Moving a parameter from outputs to inputs severs its connections via the output unregister.
    UnregisterOutputParameter(new_param)
    at_index = Math.Max(at_index, 0)
    ' Clamps the index into 0..Count, so with 3 inputs, -5 inserts at 0 and 99 inserts at 3.
    at_index = Math.Min(at_index, m_in.Count)

    m_in.Insert(at_index, new_param)
    RepairParamAttributes(new_param)
    Return True
  End Function

  Public Function RegisterOutputParam(new_param As IEH_Param) As Boolean
    Return RegisterOutputParam(new_param, Integer.MaxValue)
  End Function

  Public Function RegisterOutputParam(new_param As IEH_Param, at_index As Integer) As Boolean
    If (m_out.Contains(new_param)) Then Return True
    ' Mirrors RegisterInputParam: taking a parameter from the inputs severs its wires first.
    UnregisterInputParameter(new_param)
    at_index = Math.Max(at_index, 0)
    at_index = Math.Min(at_index, m_out.Count)

    m_out.Insert(at_index, new_param)
    RepairParamAttributes(new_param)
    Return True
  End Function

  Public Function RepairProxyParams(iDefinition As EH_Definition) As Boolean
    Dim success = True
    For Each iParam In m_in
      ' Uses And rather than AndAlso, so every input still attempts a relink after an earlier one
      ' fails.
      success = success And iParam.RelinkProxySources(iDefinition)
    Next
    Return success
  End Function

#Region "SYNC"
  ''' <summary>
  ''' Snapshot of the owner and both parameter lists, taken before a structural change and consumed
  ''' by Sync.
  ''' </summary>
  Protected Class EH_SyncObject
    Implements IEH_SyncObject

    Public m_comp As IEH_Component
    Public m_in As New List(Of IEH_Param)
    Public m_out As New List(Of IEH_Param)
  End Class

  ''' <summary>
  ''' Get a sync object.
  ''' </summary>
  Public Function EmitSyncObject() As IEH_SyncObject
    Dim pack As New EH_SyncObject
    ' Copies the lists so later edits to m_in and m_out don't change the snapshot.
    pack.m_in.AddRange(m_in)
    pack.m_out.AddRange(m_out)
    pack.m_comp = m_owner
    Return pack
  End Function

  ''' <summary>
  ''' Simply cleans up the SyncObject after usage.
  ''' </summary>
  Public Sub Sync(sync_data As IEH_SyncObject)
    Dim throw_away = 0
    Sync(sync_data, throw_away)
  End Sub

  ''' <summary>
  ''' This will iterate through all parameters and remap anything missing.
  ''' </summary>
  Public Sub Sync(sync_data As IEH_SyncObject, ByRef cleanup_count As Integer)
    ' Only accepts objects produced by EmitSyncObject; any other IEH_SyncObject fails the cast.
    Dim pack = DirectCast(sync_data, EH_SyncObject)
    cleanup_count = 0

    'inputs
    If ((pack.m_in IsNot Nothing)) Then
      For i As Integer = 0 To pack.m_in.Count - 1
        Dim iParam = pack.m_in.Item(i)
        If (iParam Is Nothing) Then Continue For
        ' A snapshot parameter that no longer belongs to the inputs is fully detached. Example:
        ' snapshot [A,B,C], current [A,C] gives cleanup_count 1 and detaches B.
        If (Not m_in.Contains(iParam)) Then
          cleanup_count += 1
          iParam.SeverAllConnections()
          iParam.Attributes.Parent = Nothing
          iParam.UpdateAttributes(Nothing)
        End If
      Next
    End If

    'outputs
    If ((pack.m_in IsNot Nothing)) Then
      For i As Integer = 0 To pack.m_out.Count - 1
        Dim iParam = pack.m_out.Item(i)
        If (iParam Is Nothing) Then Continue For
        If (Not m_out.Contains(iParam)) Then
          cleanup_count += 1
          iParam.SeverAllConnections()
          iParam.Attributes.Parent = Nothing
          iParam.UpdateAttributes(Nothing)
        End If
      Next
    End If

    ' Emptying the snapshot means a second Sync with the same object detaches nothing.
    pack.m_in.Clear()
    pack.m_out.Clear()
  End Sub

#End Region

  ''' <summary>
  ''' Calls the parameter orginizational checks on the required state.
  ''' </summary>
  ''' <remarks>On architecture changes such as a parameter deregistered, etc.</remarks>
  Public Sub OnParametersChanged()
    ' Releases spare capacity after parameters were added or removed, then relinks attributes
    ' before the owner is told to refresh.
    m_in.TrimExcess()
    m_out.TrimExcess()
    RepairParamAssociations()

    Owner.OnAttributesChanged()
    ' Expiring the layout makes the owner recompute placement for the changed parameter count.
    If (Owner.Attributes IsNot Nothing) Then Owner.Attributes.ExpireLayout()
  End Sub
#End Region

  Public Function IsParam(iParam As IEH_Param) As Boolean
    If Not (IsInputParam(iParam) OrElse IsOutputParam(iParam)) Then Return False
    Return True
  End Function

  Public Function IsInputParam(iParam As IEH_Param) As Boolean
    Return m_in.Contains(iParam)
  End Function

  Public Function IsOutputParam(iParam As IEH_Param) As Boolean
    Return m_out.Contains(iParam)
  End Function

  Public Function IndexOfInputParam(iName As String) As Integer
    For i As Integer = 0 To m_in.Count - 1
      ' Case-sensitive ordinal match on Name; returns the first hit, or -1.
      If (m_in.Item(i).Name.Equals(iName, StringComparison.Ordinal)) Then Return i
    Next
    Return -1
  End Function

  Public Function IndexOfOutputParam(iName As String) As Integer
    For i As Integer = 0 To m_out.Count - 1
      If (m_out.Item(i).Name.Equals(iName, StringComparison.Ordinal)) Then Return i
    Next
    Return -1
  End Function

  Public Function IndexOfInputParam(iUUID As Guid) As Integer
    For i As Integer = 0 To m_in.Count - 1
      ' Matches on InstanceGuid, which identifies the parameter instance, not its type.
      If (m_in.Item(i).InstanceGuid = iUUID) Then Return i
    Next
    Return -1
  End Function

  Public Function IndexOfOutputParams(iUUID As Guid) As Integer
    For i As Integer = 0 To m_out.Count - 1
      If (m_out.Item(i).InstanceGuid = iUUID) Then Return i
    Next
    Return -1
  End Function

#Region "INPUT_OUTPUT"

#Region "IO"
  Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
    Dim success = True
    ' Variable-parameter descriptions are written before the per-parameter chunks, because Read
    ' needs them first to rebuild the lists.
    Write_VariableParameters(writer)

    'input
    For in_index = 0 To Input.Count - 1
      ' The chunk index equals the list position; Read finds chunks by that same index.
      Dim inputChunk = writer.CreateChunk("param_input", in_index)
      success = success And Input(in_index).Write(inputChunk)
    Next

    'output
    For out_index = 0 To Output.Count - 1
      Dim outputChunk = writer.CreateChunk("param_output", out_index)
      success = success And Output(out_index).Write(outputChunk)
    Next

    Return success
  End Function

  Private Sub Write_VariableParameters(writer As GH_IWriter)
    ' Only owners implementing IEH_VarParamComponent store list structure; other owners rely on a
    ' fixed parameter layout.
    If Not (TypeOf Owner Is IEH_VarParamComponent) Then Exit Sub
    Dim varComp = DirectCast(Owner, IEH_VarParamComponent)

    If varComp.IsInputVariable Then
      Dim varInputChunk = writer.CreateChunk("VariableInput")
      Write_VariableParameterList(varInputChunk, m_in)
    End If

    If varComp.IsOutputVariable Then
      Dim varOutputChunk = writer.CreateChunk("VariableOutput")
      Write_VariableParameterList(varOutputChunk, m_out)
    End If
  End Sub

  Private Sub Write_VariableParameterList(writer As GH_IWriter, params As List(Of IEH_Param))
    writer.SetInt32("Count", params.Count)

    For i As Integer = 0 To params.Count - 1
      Dim param = params(i)

      ' ComponentGuid is the type id that Read passes to ComponentServer.EmitObject to construct
      ' the parameter again.
      writer.SetGuid("ID", i, param.ComponentGuid)
      writer.SetString("Name", i, param.Name)
      writer.SetString("Description", i, param.Description)
      Select Case param.Access
        ' Item access writes no Access entry; Read keeps item as its default when the entry is
        ' absent.
        Case EH_ParamAccess.item
          'Do nothing of course!
        Case EH_ParamAccess.list
          writer.SetInt32("Access", i, 1)
        Case EH_ParamAccess.tree
          writer.SetInt32("Access", i, 2)
      End Select

      writer.SetBoolean("Mutable", i, param.MutableNickName)
      writer.SetBoolean("Optional", i, param.Optional)
    Next
  End Sub

  Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
    Dim success = True
    ' Must run first: it resizes Input and Output to the archive's counts, so the loops below
    ' visit exactly the stored chunks.
    Read_VariableParameters(reader)

    'input
    For in_index = 0 To Input.Count - 1
      Dim InputChunk = reader.FindChunk("param_input", in_index)
      If (InputChunk Is Nothing) Then
        ' A missing chunk is reported on the reader and that parameter is skipped.
        reader.AddMessage("Input parameter chunk is missing. Archive is corrupt.", GH_Message_Type.error)
      Else
        success = success And Input(in_index).Read(InputChunk)
      End If
    Next

    'output
    For out_index = 0 To Output.Count - 1
      Dim OutputChunk = reader.FindChunk("param_output", out_index)
      If (OutputChunk Is Nothing) Then
        reader.AddMessage("Output parameter chunk is missing. Archive is corrupt.", GH_Message_Type.error)
      Else
        success = success And Output(out_index).Read(OutputChunk)
      End If
    Next

    Return success
  End Function

  Private Sub Read_VariableParameters(reader As GH_IReader)
    If Not (TypeOf Owner Is IEH_VarParamComponent) Then Exit Sub
    Dim varComp = DirectCast(Owner, IEH_VarParamComponent)
    ' Snapshot taken before resizing, so Sync below detaches any parameters the archive dropped.
    Dim syncData = EmitSyncObject()

    If varComp.IsInputVariable Then
      Dim varInputChunk = reader.FindChunk("VariableInput")
      If (varInputChunk IsNot Nothing) Then Read_VariableParameterList(varInputChunk, m_in)
    End If

    If varComp.IsOutputVariable Then
      Dim varOutputChunk = reader.FindChunk("VariableOutput")
      If (varOutputChunk IsNot Nothing) Then Read_VariableParameterList(varOutputChunk, m_out)
    End If

    Sync(syncData)
    ' Parents the attributes of newly created parameters and refreshes the owner's layout.
    OnParametersChanged()
  End Sub

  Private Sub Read_VariableParameterList(reader As GH_IReader, params As List(Of IEH_Param))
    Dim count = reader.GetInt32("Count")

    For i = 0 To count - 1
      ' Existing entries are kept and only positions past the current count are built. Example: 3
      ' present and Count 5 builds indices 3 and 4; their stored settings arrive later from the
      ' param_input or param_output chunks.
      If (i >= params.Count) Then
        Dim param_guid = reader.GetGuid("ID", i)
        Dim param_name = reader.GetString("Name", i)
        Dim param_desc = reader.GetString("Description", i)

        Dim param_access = EH_ParamAccess.item
        ' A non-indexed "List" flag can select list access, and an indexed Access entry then takes
        ' precedence over it.
        If reader.ItemExists("List") AndAlso reader.GetBoolean("List") Then param_access = EH_ParamAccess.list
        If reader.ItemExists("Access", i) Then
          Select Case reader.GetInt32("Access", i)
            Case 0 : param_access = EH_ParamAccess.item : Exit Select
            Case 1 : param_access = EH_ParamAccess.list : Exit Select
            Case 2 : param_access = EH_ParamAccess.tree : Exit Select
            Case Else
              ' Any unknown flag is reported, and the access already chosen is kept.
              reader.AddMessage(String.Format("Parameter Access flag {0} not recognized. Reverting to default.", reader.GetInt32("Access", i)), GH_Message_Type.error)
          End Select
        End If

        Dim param_mut = reader.GetBoolean("Mutable", i)
        Dim param_opt = reader.GetBoolean("Optional", i)

        Dim iObject = EH_InstanceServer.ComponentServer.EmitObject(param_guid)
        If (iObject Is Nothing) Then
          reader.AddMessage(String.Format("Parameter {0} could not be constructed (id: {1}).", param_name, param_guid), GH_Message_Type.error)
          reader.AddMessage("Component variable parameter deserialization reverted to Generic parameters.", GH_Message_Type.warning)
          ' When the stored type id can't be constructed, a fixed id is used instead so that the
          ' slot still holds a parameter and later chunk indices stay aligned.
          iObject = EH_InstanceServer.ComponentServer.EmitObject(New Guid("{8EC86459-BF01-4409-BAEE-174D0D2B13D0}"))
        End If

        Dim iParam = DirectCast(iObject, IEH_Param)
        iParam.Name = param_name
        iParam.Description = param_desc
        iParam.Access = param_access
        iParam.MutableNickName = param_mut
        iParam.Optional = param_opt

        params.Add(iParam)
      End If
    Next

    ' Trims from the end down to the stored count, for example 5 present and Count 2 removes
    ' indices 4, 3 and 2. These parameters are detached by the later Sync, not here.
    For i = params.Count - 1 To count Step -1
      params.RemoveAt(i)
    Next
  End Sub
#End Region

#End Region

End Class
End Namespace
