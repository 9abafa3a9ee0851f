' Keeps the ordered input and output parameter lists of one component and keeps every parameter
' registered through this class tied to it: its attributes are parented to the owner's attributes,
' and a single ObjectChanged handler re-raises its changes as server events. Register and
' Unregister calls move parameters between the two lists, and OnParametersChanged then repairs
' those ties and invalidates the owner's layout and the document caches. Serialization picks one
' of three archive layouts depending on which interfaces the owner implements. EmitSyncObject and
' Sync bracket an edit so that parameters dropped during it are isolated and detached. Enumeration
' yields all inputs followed by all outputs, and hashing digests selected parameter fields into a
' Guid.
Imports GH_IO.Types
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports GH_IO
Imports System.ComponentModel

Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Manages the input and output parameters of a component.
  ''' </summary>
  Public Class GH_ComponentParamServer
    Implements GH_ISerializable, IEnumerable(Of IGH_Param)

#Region " Parameter Registry "
    ''' <summary>
    ''' Component whose parameters are served; its Attributes object is the parent assigned to every
    ''' registered parameter's attributes, and its document is pinged to invalidate caches.
    ''' </summary>
    Private m_owner As IGH_Component
    ''' <summary>
    ''' Ordered input parameters. List order is the order used for display, serialization, hashing
    ''' and enumeration.
    ''' </summary>
    Private m_in As List(Of IGH_Param) = New List(Of IGH_Param)
    Private m_out As List(Of IGH_Param) = New List(Of IGH_Param)

    ''' <summary>
    ''' Only code in the same assembly can construct a server. A null owner only triggers the
    ''' tracing assertion; construction still completes with m_owner left as Nothing.
    ''' </summary>
    Friend Sub New(comp_owner As IGH_Component)

      m_owner = comp_owner

      If (m_owner Is Nothing) Then
        Tracing.Assert(New Guid("{F912D5AC-B6DA-48c2-A07B-ACA7A68B1D1E}"), "Cannot constuct a GH_ComponentParamServer with a null reference")
      End If
    End Sub

    ''' <summary>
    ''' Gets the owner of this server.
    ''' </summary>
    Public ReadOnly Property Owner As IGH_Component
      <System.Diagnostics.DebuggerStepThrough()> Get
        ' Returns the owner passed to the constructor; it is never reassigned afterwards.
        Return m_owner
      End Get
    End Property
#End Region

#Region " Event propagator "

    Public Event ParameterNickNameChanged(sender As Object, e As GH_ParamServerEventArgs)
    Public Event ParameterSourcesChanged(sender As Object, e As GH_ParamServerEventArgs)
    Public Event ParameterChanged(sender As Object, e As GH_ParamServerEventArgs)

    ''' <summary>
    ''' Handler attached to every registered parameter's ObjectChanged event. A nickname acceptance
    ''' also raises ParameterNickNameChanged and a source change also raises
    ''' ParameterSourcesChanged, but every change, those two included, raises ParameterChanged. The
    ''' server is the sender, and the args wrap the server, the parameter and the original change
    ''' args.
    ''' </summary>
    Private Sub LocalParameterChanged(sender As IGH_DocumentObject, e As GH_ObjectChangedEventArgs)
      If (e.Type = GH_ObjectEventType.NickNameAccepted) Then
        ' Argument objects are only allocated when someone is subscribed; the cast of sender to
        ' IGH_Param relies on this handler being attached only to parameters.
        If (ParameterNickNameChangedEvent IsNot Nothing) Then
          Dim args As GH_ParamServerEventArgs = New GH_ParamServerEventArgs(Me, CType(sender, IGH_Param), e)
          RaiseEvent ParameterNickNameChanged(Me, args)
        End If
      End If

      If (e.Type = GH_ObjectEventType.Sources) Then
        If (ParameterSourcesChangedEvent IsNot Nothing) Then
          Dim args As GH_ParamServerEventArgs = New GH_ParamServerEventArgs(Me, CType(sender, IGH_Param), e)
          RaiseEvent ParameterSourcesChanged(Me, args)
        End If
      End If
      ' Not an Else branch, so ParameterChanged fires after the specific events for the same
      ' change.
      If (ParameterChangedEvent IsNot Nothing) Then
        Dim args As GH_ParamServerEventArgs = New GH_ParamServerEventArgs(Me, CType(sender, IGH_Param), e)
        RaiseEvent ParameterChanged(Me, args)
      End If
    End Sub
#End Region

#Region " Dimensions "
    ''' <summary>
    ''' Gets a list of all input parameters.
    ''' </summary>
    Public ReadOnly Property Input() As List(Of IGH_Param)
      <System.Diagnostics.DebuggerStepThrough()> Get
        ' Returns the live list, so callers who add or remove items directly skip handler wiring
        ' and attribute repair until RepairParamAssociations or OnParametersChanged runs.
        Return m_in
      End Get
    End Property

    ''' <summary>
    ''' Gets a list of all output parameters.
    ''' </summary>
    Public ReadOnly Property Output() As List(Of IGH_Param)
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return m_out
      End Get
    End Property

    ''' <summary>
    ''' Gets the required width in pixels for input parameter attributes.
    ''' </summary>
    Public ReadOnly Property InputWidth() As Single
      Get
        ' Widest input attribute bounds, or 0 with no inputs. For example, widths 40 and 55 give
        ' 55. Each input must already have attributes, otherwise the Bounds access throws.
        Dim w As Single = 0.0F

        For i As Integer = 0 To m_in.Count - 1
          w = Math.Max(w, m_in(i).Attributes.Bounds.Width)
        Next
        Return w
      End Get
    End Property

    ''' <summary>
    ''' Gets the required width in pixels for output parameter attributes.
    ''' </summary>
    Public ReadOnly Property OutputWidth() As Single
      Get
        ' Same maximum as InputWidth, taken over the output attributes.
        Dim w As Single = 0.0F

        For i As Integer = 0 To m_out.Count - 1
          w = Math.Max(w, m_out(i).Attributes.Bounds.Width)
        Next
        Return w
      End Get
    End Property
#End Region

#Region " public API "
    ''' <summary>
    ''' Unregisters all input and output parameters.
    ''' </summary>
    Public Sub Clear()
      ' Default clearing isolates each removed parameter.
      Clear(True)
    End Sub

    ''' <summary>
    ''' Removes every parameter through the Unregister methods so handlers and parent links are
    ''' undone one by one. The lists are copied first because unregistering removes items from m_in
    ''' and m_out, and changing a list during For Each over it would throw.
    ''' </summary>
    Public Sub Clear(isolate As Boolean)
      Dim inputs = New List(Of IGH_Param)(m_in)
      For Each item In inputs
        UnregisterInputParameter(item, isolate)
      Next

      Dim outputs = New List(Of IGH_Param)(m_out)
      For Each item In outputs
        UnregisterOutputParameter(item, isolate)
      Next


      ' Parameter removal changes the set of objects the document indexes, so its object table is
      ' dropped for rebuilding.
      Dim doc = m_owner.OnPingDocument()
      If (doc IsNot Nothing) Then
        doc.DestroyObjectTable()
      End If
    End Sub

    ''' <summary>
    ''' Repairs various parameter relationships.
    ''' </summary>
    Public Sub RepairParamAssociations()

      ' Attributes are repaired before handlers are attached, so both lists end up parented to the
      ' owner even if they were filled directly.
      RepairParamAttributes(Input)
      RepairParamAttributes(Output)

      'Now register events as well.
      For i As Integer = 0 To m_in.Count - 1
        ' Removing before adding keeps exactly one subscription per parameter: RemoveHandler on a
        ' handler that is not attached does nothing, so repeated repairs never stack duplicate
        ' handlers.
        RemoveHandler m_in(i).ObjectChanged, AddressOf LocalParameterChanged
        AddHandler m_in(i).ObjectChanged, AddressOf LocalParameterChanged

      Next
      For i As Integer = 0 To m_out.Count - 1
        RemoveHandler m_out(i).ObjectChanged, AddressOf LocalParameterChanged
        AddHandler m_out(i).ObjectChanged, AddressOf LocalParameterChanged
      Next
    End Sub

    Private Sub RepairParamAttributes(params As List(Of IGH_Param))
      For Each p As IGH_Param In params
        RepairParamAttributes(p)
      Next
    End Sub

    ''' <summary>
    ''' Gives a parameter attributes linked to the owner. Missing attributes are created as linked
    ''' attributes. Existing ones are first reparented to the owner and then replaced unless they
    ''' are one of the three accepted kinds (placeholder input, placeholder output, linked).
    ''' Replacement discards any other attribute state.
    ''' </summary>
    Private Sub RepairParamAttributes(param As IGH_Param)

      If (param.Attributes Is Nothing) Then
        param.Attributes = New Attributes.GH_LinkedParamAttributes(param, Owner.Attributes)
      Else
        param.Attributes.Parent = Owner.Attributes
        If (TypeOf (param.Attributes) Is Components.GH_PlaceholderInputAttributes) = False AndAlso (TypeOf (param.Attributes) Is Components.GH_PlaceholderOutputAttributes) = False AndAlso (TypeOf (param.Attributes) Is Attributes.GH_LinkedParamAttributes) = False Then
          param.Attributes = New Attributes.GH_LinkedParamAttributes(param, Owner.Attributes)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Removes the highest existing instance of a given parameter from the list of parameters. 
    ''' </summary>
    ''' <param name="param">Parameter to remove.</param>
    Public Function UnregisterParameter(param As IGH_Param) As Boolean
      ' Default removal isolates the parameter.
      Return UnregisterParameter(param, True)
    End Function

    ''' <summary>
    ''' Tries the input list first and the output list only if that fails. Returns False when the
    ''' parameter is in neither list.
    ''' </summary>
    Public Function UnregisterParameter(param As IGH_Param, isolate As Boolean) As Boolean
      If (UnregisterInputParameter(param, isolate)) Then Return True
      If (UnregisterOutputParameter(param, isolate)) Then Return True

      Return False
    End Function

    ''' <summary>
    ''' Removes a given input parameter from the list of parameters. 
    ''' </summary>
    ''' <param name="param">Parameter to remove.</param>
    Public Function UnregisterInputParameter(param As IGH_Param) As Boolean
      Return UnregisterInputParameter(param, True)
    End Function

    Public Function UnregisterInputParameter(param As IGH_Param, isolate As Boolean) As Boolean
      ' Lookup uses List.IndexOf, so the first matching entry is removed and an unregistered
      ' parameter returns False without side effects.
      Dim index As Integer = m_in.IndexOf(param)
      If (index < 0) Then Return False

      ' The handler is detached before removal so later changes on the removed parameter no longer
      ' reach this server's events.
      RemoveHandler param.ObjectChanged, AddressOf LocalParameterChanged
      m_in.RemoveAt(index)

      If isolate Then param.IsolateObject()
      ' The parent is cleared only while it still points at this owner's attributes, so attributes
      ' already re-parented elsewhere are left alone.
      If (param.Attributes IsNot Nothing AndAlso param.Attributes.Parent Is Owner.Attributes) Then
        param.Attributes.Parent = Nothing
      End If

      Return True
    End Function

    ''' <summary>
    ''' Removes a given output parameter from the list of parameters. 
    ''' </summary>
    ''' <param name="param">Parameter to remove.</param>
    Public Function UnregisterOutputParameter(param As IGH_Param) As Boolean
      Return UnregisterOutputParameter(param, True)
    End Function

    Public Function UnregisterOutputParameter(param As IGH_Param, isolate As Boolean) As Boolean
      ' Mirror of UnregisterInputParameter for the output list, with the same handler, isolation
      ' and parent-clearing steps.
      Dim idx As Integer = m_out.IndexOf(param)
      If (idx < 0) Then Return False

      RemoveHandler param.ObjectChanged, AddressOf LocalParameterChanged
      m_out.RemoveAt(idx)

      If (isolate) Then param.IsolateObject()
      If (param.Attributes IsNot Nothing AndAlso param.Attributes.Parent Is Owner.Attributes) Then
        param.Attributes.Parent = Nothing
      End If

      Return True
    End Function
    ''' <summary>
    ''' Creates an editable copy of a parameter.
    ''' </summary>
    ''' <param name="original">Original parameter.</param>
    ''' <returns>Editable parameter copy.</returns>
    Public Shared Function CreateDuplicate(original As IGH_Param) As IGH_Param
      ' Copies a parameter by writing it to a loose chunk and reading that into a freshly created
      ' instance. Any failure along the way, including exceptions, yields Nothing rather than
      ' throwing.
      Dim original_attributes As IGH_Attributes = original.Attributes

      Try
        ' A parameter without attributes gets a temporary NullParamAttributes, whose Read and
        ' Write succeed without touching the archive; the Finally block puts Nothing back whether
        ' the copy succeeded or not.
        If (original_attributes Is Nothing) Then
          original.Attributes = New NullParamAttributes(original)
        End If

        Dim temp As GH_LooseChunk = New GH_LooseChunk("param")
        If Not original.Write(temp) Then Return Nothing

        ' The instance is created from the component server by the parameter's ComponentGuid,
        ' falling back to the runtime type's parameterless constructor; a missing constructor
        ' throws and is caught below.
        Dim obj As Object = Instances.ComponentServer.EmitObject(original.ComponentGuid)
        If (obj Is Nothing) Then obj = Activator.CreateInstance(original.[GetType]())
        If (obj Is Nothing) Then Return Nothing
        If (TypeOf obj Is IGH_Param = False) Then Return Nothing

        Dim param As IGH_Param = DirectCast(obj, IGH_Param)
        ' The copy only counts as valid if it can read back everything the original wrote.
        If (param.Read(temp) = False) Then Return Nothing

        Return param

      Catch ex As Exception
        Return Nothing
      Finally
        If (original_attributes Is Nothing) Then
          original.Attributes = Nothing
        End If
      End Try
    End Function

    Public Function RegisterInputParam(new_param As IGH_Param) As Boolean
      ' Integer.MaxValue is clamped to the list count below, so this overload appends.
      Return RegisterInputParam(new_param, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' Registers an input parameter. If the input parameter is already registered, return true.
    ''' </summary>
    ''' <param name="new_param">Parameter to register.</param>
    ''' <returns>True on success, False on error.</returns>
    Public Function RegisterInputParam(new_param As IGH_Param, at_index As Integer) As Boolean
      ' A parameter that is already an input is left at its current index and reported as success.
      ' If it is currently an output it is first unregistered there with isolation, so one
      ' parameter is never in both lists.
      If (m_in.Contains(new_param)) Then Return True
      UnregisterOutputParameter(new_param)

      ' Clamps the index into 0..Count. For example, with 3 inputs, -5 becomes 0 and 10 becomes 3,
      ' which appends.
      at_index = Math.Max(at_index, 0)
      at_index = Math.Min(at_index, m_in.Count)

      m_in.Insert(at_index, new_param)
      ' Attributes are repaired right after insertion so the new input is parented to the owner
      ' before any layout.
      RepairParamAttributes(new_param)

      ' Remove-then-add keeps a single subscription even if the parameter was wired before.
      RemoveHandler new_param.ObjectChanged, AddressOf LocalParameterChanged
      AddHandler new_param.ObjectChanged, AddressOf LocalParameterChanged

      Return True
    End Function

    Public Function RegisterOutputParam(new_param As IGH_Param) As Boolean
      ' Appends because Integer.MaxValue is clamped to the output count.
      Return RegisterOutputParam(new_param, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' Registers an output parameter. If the output parameter is already registered, return true. 
    ''' </summary>
    ''' <param name="new_param">Parameter to register.</param>
    ''' <returns>True on success, false on error.</returns>
    Public Function RegisterOutputParam(new_param As IGH_Param, at_index As Integer) As Boolean
      ' Same rules as RegisterInputParam with the roles reversed: an existing output keeps its
      ' index, and an input is unregistered with isolation before it is inserted here.
      If (m_out.Contains(new_param)) Then Return True
      UnregisterInputParameter(new_param)

      at_index = Math.Max(at_index, 0)
      at_index = Math.Min(at_index, m_out.Count)

      m_out.Insert(at_index, new_param)
      RepairParamAttributes(new_param)

      RemoveHandler new_param.ObjectChanged, AddressOf LocalParameterChanged
      AddHandler new_param.ObjectChanged, AddressOf LocalParameterChanged

      Return True
    End Function

    ''' <summary>
    ''' Relinks proxy sources of every input against the given document; outputs are not visited.
    ''' VB's And does not short-circuit, so every input is relinked even after one fails, and the
    ''' result is False if any relink failed.
    ''' </summary>
    Public Function RepairProxyParams(document As GH_Document) As Boolean
      Dim success As Boolean = True

      For Each p In m_in
        success = success And p.RelinkProxySources(document)
      Next

      Return success
    End Function
#End Region

#Region " Sync "

    ''' <summary>
    ''' Opaque handle returned by EmitSyncObject; Sync only accepts the private GH_SyncObject
    ''' implementation.
    ''' </summary>
    Public Interface IGH_SyncObject
    End Interface

    ''' <summary>
    ''' Represents a static synchronization object.
    ''' </summary>
    Private Class GH_SyncObject
      Implements IGH_SyncObject

      ''' <summary>
      ''' Snapshot of the owner and of both parameter lists taken by EmitSyncObject.
      ''' </summary>
      Friend m_comp As IGH_Component
      Friend m_in As List(Of IGH_Param) = New List(Of IGH_Param)
      Friend m_out As List(Of IGH_Param) = New List(Of IGH_Param)
    End Class

    ''' <summary>
    ''' Captures shallow copies of the current input and output lists. Pass the result to Sync after
    ''' editing the parameters so anything removed in between gets cleaned up.
    ''' </summary>
    Public Function EmitSyncObject() As IGH_SyncObject
      Dim item As GH_SyncObject = New GH_SyncObject()
      item.m_in.AddRange(m_in)
      item.m_out.AddRange(m_out)
      item.m_comp = m_owner
      Return item
    End Function

    ''' <summary>
    ''' Untyped entry point: Nothing is ignored, and any object that is not an IGH_SyncObject throws
    ''' InvalidCastException.
    ''' </summary>
    Public Sub Sync(sync_data As Object)
      If (sync_data IsNot Nothing) Then
        Dim data As IGH_SyncObject = TryCast(sync_data, IGH_SyncObject)
        If (data Is Nothing) Then Throw New System.InvalidCastException("sync_data needs to be obtained by calling EmitSyncObject()")

        Sync(data)
      End If
    End Sub
    Public Sub Sync(sync_data As IGH_SyncObject)
      ' Discards the cleanup count.
      Dim c As Integer = 0
      Sync(sync_data, c)
    End Sub
    ''' <summary>
    ''' Compares the snapshot with the current lists. Each snapshot parameter that is no longer
    ''' registered is isolated, detached from its parent and stripped of its attributes, and
    ''' cleanup_count counts them. For example, a snapshot of inputs A,B,C against current inputs
    ''' A,C cleans B and sets the count to 1. An IGH_SyncObject from another implementation fails
    ''' the DirectCast with InvalidCastException.
    ''' </summary>
    Public Sub Sync(sync_data As IGH_SyncObject, ByRef cleanup_count As Integer)
      Dim data As GH_SyncObject = DirectCast(sync_data, GH_SyncObject)
      cleanup_count = 0

      If (data.m_in IsNot Nothing) Then

        For i As Integer = 0 To data.m_in.Count - 1
          Dim p As IGH_Param = data.m_in(i)

          If (p IsNot Nothing) AndAlso (m_in.Contains(p) = False) Then

            cleanup_count += 1
            p.IsolateObject()
            p.Attributes.Parent = Nothing
            p.Attributes = Nothing
          End If
        Next
      End If
      If (data.m_in IsNot Nothing) Then

        For i As Integer = 0 To data.m_out.Count - 1
          Dim p As IGH_Param = data.m_out(i)

          If (p IsNot Nothing) AndAlso (m_out.Contains(p) = False) Then

            cleanup_count += 1
            p.IsolateObject()
            p.Attributes.Parent = Nothing
            p.Attributes = Nothing
          End If
        Next
      End If

      ' The snapshot lists are emptied afterwards, so syncing the same object a second time cleans
      ' nothing.
      data.m_in.Clear()
      data.m_out.Clear()
    End Sub
#End Region

#Region " access based parameter counting "

    ''' <summary>
    ''' Counts inputs whose Access flags are all contained in the given mask, because (p.Access And
    ''' access) equals p.Access only when no bit of p.Access lies outside the mask. Outputs are not
    ''' counted.
    ''' </summary>
    Public Function AccessCount(access As GH_ParamAccess) As Integer
      Dim count As Integer = 0
      For Each p As IGH_Param In m_in
        If (p.Access And access) = p.Access Then
          count += 1
        End If
      Next

      Return count
    End Function

    ''' <summary>
    ''' Checks whether no input parameter has item access.
    ''' </summary>
    Public ReadOnly Property OnlyTreeAndListParameters() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> Get

        ' Returns True for a component with no inputs.
        For Each p As IGH_Param In m_in
          If (p.Access = GH_ParamAccess.item) Then Return False
        Next

        Return True
      End Get
    End Property

    ''' <summary>
    ''' Checks whether all input parameters have tree access.
    ''' </summary>
    Public ReadOnly Property OnlyTreeParameters() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> Get

        ' Also True when there are no inputs.
        For Each p As IGH_Param In m_in
          If (p.Access <> GH_ParamAccess.tree) Then Return False
        Next

        Return True
      End Get
    End Property
#End Region

#Region " parameter events "
    ''' <summary>
    ''' To be invoked when Parameters are added. Analyses inconsistencies and invokes AttributesChanged()
    ''' </summary>
    Public Sub OnParametersChanged()
      ' The required order: trim, then repair attributes and handlers, then tell the owner its
      ' attributes changed, expire the layout, and finally drop the document's object table and
      ' attribute cache so they are rebuilt from the new parameter set.
      m_in.TrimExcess()
      m_out.TrimExcess()

      RepairParamAssociations()
      Owner.OnAttributesChanged()
      If (Owner.Attributes IsNot Nothing) Then Owner.Attributes.ExpireLayout()

      Dim doc = m_owner.OnPingDocument()
      If (doc IsNot Nothing) Then
        doc.DestroyObjectTable()
        doc.DestroyAttributeCache()
      End If
    End Sub
#End Region

#Region " Nickname invention & retrieval "
    ''' <summary>
    ''' Invent a Nickname for a parameter.
    ''' </summary>
    Public Shared Function InventUniqueNickname(allowedChars As String, existingNames As IEnumerable(Of IGH_Param)) As String

      ' Names are collected into a list first because the string overload enumerates existingNames
      ' once per candidate, and a list can be enumerated repeatedly.
      Dim nicknames As List(Of String) = New List(Of String)()

      For Each item In existingNames
        nicknames.Add(item.NickName)
      Next
      Return InventUniqueNickname(allowedChars, nicknames)
    End Function

    ''' <summary>
    ''' Takes candidates from a GH_StringPattern over allowedChars until one matches no existing
    ''' name, ignoring case. Nothing or empty arguments throw before any work is done.
    ''' </summary>
    Public Shared Function InventUniqueNickname(allowedChars As String, existingNames As IEnumerable(Of String)) As String
      If (allowedChars Is Nothing) Then Throw New ArgumentNullException("allowedChars")
      If (existingNames Is Nothing) Then Throw New ArgumentNullException("existingNames")
      If (allowedChars.Length = 0) Then Throw New InvalidOperationException("allowedChars must have at least some characters")

      Dim pattern As GH_StringPattern = New GH_StringPattern(allowedChars, 100)
      Dim S As String
      Dim ok As Boolean

      Do
        S = pattern.[Next]()
        ' When the pattern is exhausted it falls back to a random nine-letter name: one uppercase
        ' ASCII letter from 65..90 and eight lowercase from 97..122, since Random.Next excludes
        ' its upper bound. This name is returned without being checked against existingNames.
        If (S Is Nothing) Then
          Dim rnd As System.Random = New Random()

          S = String.Empty
          S += Chr(rnd.Next(65, 91))
          S += Chr(rnd.Next(97, 123))
          S += Chr(rnd.Next(97, 123))
          S += Chr(rnd.Next(97, 123))
          S += Chr(rnd.Next(97, 123))
          S += Chr(rnd.Next(97, 123))
          S += Chr(rnd.Next(97, 123))
          S += Chr(rnd.Next(97, 123))
          S += Chr(rnd.Next(97, 123))

          Return S
        End If

        ok = True
        For Each extant As String In existingNames
          ' Ordinal case-insensitive comparison, so "A" collides with an existing "a".
          If (S.Equals(extant, StringComparison.OrdinalIgnoreCase)) Then
            ok = False
            Exit For
          End If
        Next
      Loop Until ok = True

      Return S
    End Function

    ''' <summary> Checks if a parameter is registered in this server. </summary>
    ''' <param name="param"> The parameter to test. </param>
    ''' <returns> True if the parameter is registered, false otherwise. </returns>
    Public Function IsParam(param As IGH_Param) As Boolean
      ' True if the parameter is in either list.
      Return IsInputParam(param) OrElse IsOutputParam(param)
    End Function

    ''' <summary> Tests if this parameter is registered as an input. </summary>
    ''' <param name="param"> The parameter to test. </param>
    ''' <returns> True if the parameter was registered as an input, false otherwise. </returns>
    Public Function IsInputParam(param As IGH_Param) As Boolean
      Return (m_in.Contains(param))
    End Function

    ''' <summary> Tests if this parameter is registered as an output. </summary>
    ''' <param name="param"> The parameter to test. </param>
    ''' <returns> True if the parameter was registered as an output, false otherwise. </returns>
    Public Function IsOutputParam(param As IGH_Param) As Boolean
      Return (m_out.Contains(param))
    End Function

    ''' <summary>
    ''' Finds an parameter by name. If the parameter cannot be found, -1 is returned.
    ''' </summary>
    ''' <param name="name">Name of the parameter.</param>
    ''' <returns>The index of the parameter if successful, otherwise -1.</returns>
    Public Function IndexOfInputParam(name As String) As Integer
      ' Matches on Name, not NickName, and the comparison is ordinal and case-sensitive. The first
      ' match wins.
      For i As Integer = 0 To m_in.Count - 1
        If (m_in(i).Name.Equals(name, StringComparison.Ordinal)) Then Return i
      Next

      Return -1
    End Function

    Public Function IndexOfOutputParam(name As String) As Integer
      For i As Integer = 0 To m_out.Count - 1
        If (m_out(i).Name.Equals(name, StringComparison.Ordinal)) Then Return i
      Next

      Return -1
    End Function

    ''' <summary>
    ''' Looks the name up only on the requested side. A side other than Input or Output, or a
    ''' missing name, returns Nothing.
    ''' </summary>
    Public Function GetParam(name As String, side As GH_ParameterSide) As IGH_Param
      Select Case (side)
        Case GH_ParameterSide.Input
          Dim idx As Integer = IndexOfInputParam(name)
          If (idx >= 0) Then Return Input(idx)
        Case GH_ParameterSide.Output
          Dim idx = IndexOfOutputParam(name)
          If (idx >= 0) Then Return Output(idx)
      End Select

      Return Nothing
    End Function

    ''' <summary>
    ''' Finds the first input whose InstanceGuid equals id, or returns -1.
    ''' </summary>
    Public Function IndexOfInputParam(id As Guid) As Integer
      For i As Integer = 0 To m_in.Count - 1
        If (m_in(i).InstanceGuid = id) Then Return i
      Next

      Return -1
    End Function

    Public Function IndexOfOutputParam(id As Guid) As Integer
      For i As Integer = 0 To m_out.Count - 1
        If (m_out(i).InstanceGuid = id) Then Return i
      Next

      Return -1
    End Function
#End Region

#Region " Parameter sorting "

    ''' <summary>
    ''' Generates a hash code based on the nicknames, access and types of all parameters.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer

      ' Hashes nicknames, access and type ids of both sides, then folds the 16-byte Guid into an
      ' Int32 by XOR-ing its bytes 0-3 with bytes 4-7; the last eight bytes do not contribute.
      Dim id As Guid = GetHashCode(GH_ParamHashFields.Input Or GH_ParamHashFields.Output Or GH_ParamHashFields.NickName Or GH_ParamHashFields.Access Or GH_ParamHashFields.TypeId)
      Dim bits As Byte() = id.ToByteArray()

      Return BitConverter.ToInt32(bits, 0) Xor BitConverter.ToInt32(bits, 4)
    End Function

    ''' <summary>
    ''' Digests the requested fields of every parameter, in list order, into a Guid. Reordering
    ''' parameters therefore changes the hash. The Input and Output bits choose which lists to
    ''' include and are stripped from the field mask before per-parameter writing.
    ''' </summary>
    Public Overloads Function GetHashCode(fields As GH_ParamHashFields) As Guid

      ' No fields, or no side selected, returns the empty Guid without hashing anything.
      If (fields = GH_ParamHashFields.None) Then Return New Guid()

      Dim bInput As Boolean = ((fields And GH_ParamHashFields.Input) = GH_ParamHashFields.Input)
      Dim bOutput As Boolean = ((fields And GH_ParamHashFields.Output) = GH_ParamHashFields.Output)
      fields = fields And (Not (CType(CType(GH_ParamHashFields.Input, Integer) Or CType(GH_ParamHashFields.Output, Integer), GH_ParamHashFields)))

      If ((Not bInput) AndAlso (Not bOutput)) Then Return New Guid()

      Dim mem As System.IO.MemoryStream = New System.IO.MemoryStream()
      Dim writer As System.IO.BinaryWriter = New System.IO.BinaryWriter(mem)

      If (bInput) Then

        ' The "Input" and "Output" markers separate the two sides, so moving a parameter from one
        ' side to the other changes the digest.
        writer.Write("Input")
        For Each param In Input
          WriteParamHashData(writer, param, fields)
        Next param
      End If

      If (bOutput) Then

        writer.Write("Output")
        For Each param In Output
          WriteParamHashData(writer, param, fields)
        Next param
      End If

      ' The writer is flushed before hashing so all buffered bytes are in the memory stream.
      writer.Flush()
      Dim hash As Guid = GH_Convert.ToSHA_Hash(mem)
      writer.Close()
      mem.Dispose()

      Return hash
    End Function

    ''' <summary>
    ''' Appends the selected fields of one parameter in a fixed order: instance id, type id,
    ''' nickname, access name, source ids, recipient ids, expression, type hint, persistent data and
    ''' serialized data. Source and recipient ids are written in list order behind marker strings.
    ''' </summary>
    Public Shared Sub WriteParamHashData(writer As System.IO.BinaryWriter, param As IGH_Param, fields As GH_ParamHashFields)

      If ((fields And GH_ParamHashFields.InstanceId) = GH_ParamHashFields.InstanceId) Then writer.Write(param.InstanceGuid.ToByteArray())
      If ((fields And GH_ParamHashFields.TypeId) = GH_ParamHashFields.TypeId) Then writer.Write(param.ComponentGuid.ToByteArray())

      If ((fields And GH_ParamHashFields.NickName) = GH_ParamHashFields.NickName) Then writer.Write(param.NickName)
      If ((fields And GH_ParamHashFields.Access) = GH_ParamHashFields.Access) Then writer.Write(param.Access.ToString())

      If ((fields And GH_ParamHashFields.Sources) = GH_ParamHashFields.Sources) Then

        writer.Write("Sources")
        For Each p In param.Sources
          writer.Write(p.InstanceGuid.ToByteArray())
        Next
      End If

      If ((fields And GH_ParamHashFields.Recipients) = GH_ParamHashFields.Recipients) Then

        writer.Write("Recipients")
        For Each p In param.Recipients
          writer.Write(p.InstanceGuid.ToByteArray())
        Next
      End If

      ' The Expression property is read by name through InvokeGetterSafe, and only a String value
      ' is hashed. Any exception is swallowed, so a parameter without that property just
      ' contributes nothing here.
      If ((fields And GH_ParamHashFields.Expression) = GH_ParamHashFields.Expression) Then
        Try
          Dim ex As Object = Grasshopper.Utility.InvokeGetterSafe(param, "Expression")
          If (ex IsNot Nothing) Then
            Dim s As String = TryCast(ex, String)
            If (s IsNot Nothing) Then writer.Write(s)
          End If
        Catch exc As Exception
          'Nothing to do.
        End Try
      End If

      If ((fields And GH_ParamHashFields.TypeHint) = GH_ParamHashFields.TypeHint) Then

        ' Type hints are only hashed for script variable parameters that have a hint set.
        Dim var As Param_ScriptVariable = TryCast(param, Param_ScriptVariable)
        If (var IsNot Nothing AndAlso var.TypeHint IsNot Nothing) Then writer.Write(var.TypeHint.HintID.ToByteArray())
      End If

      If ((fields And GH_ParamHashFields.PersistentData) = GH_ParamHashFields.PersistentData) Then

        Try
          ' PersistentData is also fetched by name. Each item is written as IGH_Goo into its own
          ' indexed "Item" chunk, and the binary form of the whole chunk is hashed. Failures,
          ' including an item that is not IGH_Goo, are swallowed.
          Dim pdata As Object = Grasshopper.Utility.InvokeGetterSafe(param, "PersistentData")
          If (pdata IsNot Nothing) Then
            Dim iter = TryCast(pdata, IEnumerable)
            If (iter IsNot Nothing) Then
              Dim chunk As GH_IO.Serialization.GH_LooseChunk = New GH_IO.Serialization.GH_LooseChunk("PersistentData")
              Dim ind As Integer = -1
              For Each goo As IGH_Goo In iter
                ind += 1
                Dim gooChunk = chunk.CreateChunk("Item", ind)
                goo.Write(gooChunk)
              Next

              writer.Write(chunk.Serialize_Binary())
            End If
          End If
        Catch ex As Exception
          'Nothing to do.
        End Try
      End If

      If ((fields And GH_ParamHashFields.SerialData) = GH_ParamHashFields.SerialData) Then
        ' Serial data hashes the parameter's complete Write output, so any archived state affects
        ' the digest.
        Dim chunk As GH_IO.Serialization.GH_LooseChunk = New GH_IO.Serialization.GH_LooseChunk("SerialData")
        param.Write(chunk)
        writer.Write(chunk.Serialize_Binary())
      End If

    End Sub


    ''' <summary>
    ''' Searches inputs before outputs and returns the first parameter with the given InstanceGuid,
    ''' or Nothing.
    ''' </summary>
    Public Function Find(id As Guid) As IGH_Param
      For Each p In m_in
        If (p.InstanceGuid = id) Then Return p
      Next

      For Each p In m_out
        If (p.InstanceGuid = id) Then Return p
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Sort the input parameters for this component. The order of the incoming arrays should correspond to the order
    ''' of the existing (current) parameters.
    ''' </summary>
    ''' <param name="keys">Sorting keys, one for each input parameter.</param>
    Public Sub SortInput(keys As Double())
      ' With no inputs the method returns before validating keys, so Nothing is accepted in that
      ' case.
      If (m_in.Count = 0) Then Return
      If (keys Is Nothing) Then Throw New ArgumentNullException("keys")
      If (keys.Length <> m_in.Count) Then Throw New IndexOutOfRangeException("keys array must contain the same number of items as the parameter array")

      ' Array.Sort reorders the keys array and the items array together, so the keys are cloned to
      ' leave the caller's array untouched. For example, keys {2,0,1} over inputs A,B,C yield
      ' B,C,A. Array.Sort is not stable, so inputs with equal keys may change their relative
      ' order.
      keys = DirectCast(keys.Clone(), Double())
      Dim par As IGH_Param() = m_in.ToArray()
      Array.Sort(keys, par)

      ' The list object is refilled rather than replaced, so references obtained from Input stay
      ' valid. OnParametersChanged then refreshes layout and caches.
      m_in.Clear()
      m_in.AddRange(par)
      OnParametersChanged()
    End Sub
    Public Sub SortInput(keys As Single())
      ' Widens the keys to Double and defers to the Double overload, which checks the length.
      If (keys Is Nothing) Then Throw New ArgumentNullException("keys")

      Dim buff As Double() = New Double(keys.Length - 1) {}
      For i As Integer = 0 To keys.Length - 1
        buff(i) = keys(i)
      Next

      SortInput(buff)
    End Sub
    Public Sub SortInput(keys As Integer())
      ' Integer keys widen to Double exactly, and the Double overload does the validation and
      ' sorting.
      If (keys Is Nothing) Then Throw New ArgumentNullException("keys")

      Dim buff As Double() = New Double(keys.Length - 1) {}
      For i As Integer = 0 To keys.Length - 1
        buff(i) = keys(i)
      Next

      SortInput(buff)
    End Sub


    ''' <summary>
    ''' Sort the output parameters for this component. The order of the incoming arrays should correspond to the order
    ''' of the existing (current) parameters.
    ''' </summary>
    ''' <param name="keys">Sorting keys, one for each output parameter.</param>
    Public Sub SortOutput(keys As Double())
      ' Same rules as SortInput applied to the outputs: an empty list returns early, a null or
      ' mismatched-length key array throws, and the caller's keys are left intact.
      If (m_out.Count = 0) Then Return
      If (keys Is Nothing) Then Throw New ArgumentNullException("keys")
      If (keys.Length <> m_out.Count) Then Throw New IndexOutOfRangeException("keys array must contain the same number of items as the parameter array")

      keys = DirectCast(keys.Clone(), Double())
      Dim par As IGH_Param() = m_out.ToArray()
      Array.Sort(keys, par)

      m_out.Clear()
      m_out.AddRange(par)
      OnParametersChanged()
    End Sub
    Public Sub SortOutput(keys As Single())
      ' Widens to Double and lets the Double overload validate and sort.
      If (keys Is Nothing) Then Throw New ArgumentNullException("keys")

      Dim buff As Double() = New Double(keys.Length - 1) {}
      For i As Integer = 0 To keys.Length - 1
        buff(i) = keys(i)
      Next

      SortOutput(buff)
    End Sub
    Public Sub SortOutput(keys As Integer())
      ' Widens Integer keys to Double for the Double overload.
      If (keys Is Nothing) Then Throw New ArgumentNullException("keys")

      Dim buff As Double() = New Double(keys.Length - 1) {}
      For i As Integer = 0 To keys.Length - 1
        buff(i) = keys(i)
      Next

      SortOutput(buff)
    End Sub

#End Region

#Region " Slightly old, slightly messy serialization "

    ''' <summary>
    ''' Writes the parameters in the layout the owner supports. Var-param owners first get the
    ''' VariableInput/VariableOutput header. Variable-parameter owners then store full data with
    ''' type ids; all others store each parameter into an indexed "param_input" or "param_output"
    ''' chunk. The non-short-circuit And keeps writing after a failure and reports False if any
    ''' write failed.
    ''' </summary>
    Public Function Write(writer As GH_IWriter) As Boolean _
     Implements GH_ISerializable.Write
      Dim v As Boolean = True

      ' * Read or Write 'IGH_VarParamComponent' derived parameters. 
      If (TypeOf (m_owner) Is IGH_VarParamComponent) Then Write_IGH_VarParam(writer)
      If (TypeOf (m_owner) Is IGH_VariableParameterComponent) Then
        v = WriteAllParameterData(writer)
      Else
        For i As Integer = 0 To Input.Count - 1
          Dim ghio As GH_IWriter = writer.CreateChunk("param_input", i)
          v = v And Input(i).Write(ghio)
        Next
        For i As Integer = 0 To Output.Count - 1
          Dim ghio As GH_IWriter = writer.CreateChunk("param_output", i)
          v = v And Output(i).Write(ghio)
        Next
      End If

      Return v
    End Function

    ''' <summary>
    ''' Mirrors Write. Var-param owners first rebuild their parameter lists from the header, and
    ''' variable-parameter owners return immediately if the full data loads. Otherwise the indexed
    ''' per-parameter chunks are read into the parameters that already exist.
    ''' </summary>
    Public Function Read(reader As GH_IReader) As Boolean _
     Implements GH_ISerializable.Read
      Dim v As Boolean = True

      ' * Read or Write 'IGH_VarParamComponent' derived parameters.
      If (TypeOf (m_owner) Is IGH_VarParamComponent) Then
        Read_IGH_VarParam(reader)
      ElseIf (TypeOf (m_owner) Is IGH_VariableParameterComponent) Then
        v = ReadAllParameterData(reader)
        If (v) Then Return True
      End If

      For i As Integer = 0 To Input.Count - 1
        Dim ghio As GH_IReader = reader.FindChunk("param_input", i)
        ' A missing chunk is reported on the archive and that parameter keeps its current state;
        ' reading continues with the next index.
        If (ghio Is Nothing) Then
          reader.AddMessage("Input parameter chunk is missing. Archive is corrupt.", GH_Message_Type.error)
        Else
          ' Access is captured before reading and restored afterwards, so the component's own
          ' access setting overrides the archived one. Script variable inputs are the exception
          ' and keep the archived access.
          Dim access As GH_ParamAccess = Input(i).Access
          v = v And Input(i).Read(ghio)
          If (TypeOf (Input(i)) Is Param_ScriptVariable = False) Then
            Input(i).Access = access
          End If
        End If
      Next
      For i As Integer = 0 To Output.Count - 1
        Dim ghio As GH_IReader = reader.FindChunk("param_output", i)
        If (ghio Is Nothing) Then
          reader.AddMessage("Output parameter chunk is missing. Archive is corrupt.", GH_Message_Type.error)
        Else
          ' Outputs always get their pre-read access back.
          Dim access As GH_ParamAccess = Output(i).Access
          v = v And Output(i).Read(ghio)
          Output(i).Access = access
        End If
      Next

      v = True

      Return v
    End Function


    ''' <summary> Writing IGH_VariableParam and IGH_VariableOutputParamhandler objects. </summary>
    ''' <param name="writer"> The serialization archive to write inside. </param>
    Private Sub Write_IGH_VarParam(writer As GH_IWriter)
      ' Stores only the sides the owner declares variable, each in its own named chunk.
      If (TypeOf m_owner Is IGH_VarParamComponent) Then
        Dim vp_owner As IGH_VarParamComponent = CType(m_owner, IGH_VarParamComponent)
        If (vp_owner.IsInputVariable) Then
          Dim grp As GH_IWriter = writer.CreateChunk("VariableInput")
          Write_IGH_VarParamList(grp, m_in)
        End If
        If (vp_owner.IsOutputVariable) Then
          Dim grp As GH_IWriter = writer.CreateChunk("VariableOutput")
          Write_IGH_VarParamList(grp, m_out)
        End If
      End If
    End Sub

    Private Sub Write_IGH_VarParamList(writer As GH_IWriter, params As List(Of IGH_Param))
      ' Stores a count plus indexed ID, Name, Description, Access, Mutable and Optional values.
      ' Access is written as 1 for list and 2 for tree and left out for item, which the reader
      ' treats as item by default.
      writer.SetInt32("Count", params.Count)
      For i As Integer = 0 To params.Count - 1
        Dim p As IGH_Param = params(i)
        writer.SetGuid("ID", i, p.ComponentGuid)
        writer.SetString("Name", i, p.Name)
        writer.SetString("Description", i, p.Description)

        Select Case (p.Access)
          Case GH_ParamAccess.list
            writer.SetInt32("Access", i, 1)
          Case GH_ParamAccess.tree
            writer.SetInt32("Access", i, 2)
          Case GH_ParamAccess.item
            'Do nothing, assume item access.
        End Select

        writer.SetBoolean("Mutable", i, p.MutableNickName)
        writer.SetBoolean("Optional", i, p.Optional)
      Next
    End Sub

    ''' <summary> Reading IGH_VarParam objects. </summary>
    ''' <param name="reader"> The serialization archive to read from. </param>
    Private Sub Read_IGH_VarParam(reader As GH_IReader)
      ' Rebuilds the variable sides from the archive and notifies the owner per side. An owner
      ' declaring neither side variable falls into the last branch and reads both groups; a
      ' missing group is simply skipped.
      If (TypeOf m_owner Is IGH_VarParamComponent) Then
        Dim vp_owner As IGH_VarParamComponent = CType(m_owner, IGH_VarParamComponent)
        ' Snapshot taken before the lists change, so the Sync below isolates any parameter trimmed
        ' away by the read.
        Dim old As IGH_SyncObject = EmitSyncObject()

        If (vp_owner.IsInputVariable AndAlso (Not vp_owner.IsOutputVariable)) Then
          ' ** Input only
          Read_IGH_VarParamInputParams(reader)
          vp_owner.ParametersModified(GH_VarParamSide.Input)
        ElseIf (vp_owner.IsOutputVariable AndAlso (Not vp_owner.IsInputVariable)) Then
          ' ** Output only
          Read_IGH_VarParamOutputParams(reader)
          vp_owner.ParametersModified(GH_VarParamSide.Output)
        Else
          ' ** Input and output
          Read_IGH_VarParamInputParams(reader)
          vp_owner.ParametersModified(GH_VarParamSide.Input)
          Read_IGH_VarParamOutputParams(reader)
          vp_owner.ParametersModified(GH_VarParamSide.Output)
        End If

        ' The read appends new parameters straight into the lists, so OnParametersChanged is
        ' needed afterwards to give them linked attributes and event handlers.
        Sync(old)
        OnParametersChanged()
      End If
    End Sub

    Private Sub Read_IGH_VarParamInputParams(reader As GH_IReader)
      ' A missing VariableInput group leaves the inputs untouched.
      Dim grp As GH_IReader = reader.FindChunk("VariableInput")
      If (grp IsNot Nothing) Then
        Read_IGH_VarParamParamList(grp, m_in)
      End If
    End Sub

    Private Sub Read_IGH_VarParamOutputParams(reader As GH_IReader)
      ' A missing VariableOutput group leaves the outputs untouched.
      Dim grp As GH_IReader = reader.FindChunk("VariableOutput")
      If (grp IsNot Nothing) Then
        Read_IGH_VarParamParamList(grp, m_out)
      End If
    End Sub

    ''' <summary>
    ''' Resizes the list to the archived count. Only positions beyond the current length are created
    ''' from the archive; existing parameters are kept as they are. For example, 3 parameters and a
    ''' count of 5 create items 3 and 4, while 5 parameters and a count of 2 remove items 4, 3 and
    ''' 2.
    ''' </summary>
    Private Sub Read_IGH_VarParamParamList(reader As GH_IReader, params As List(Of IGH_Param))
      Dim count As Integer = reader.GetInt32("Count")
      For i As Integer = 0 To count - 1
        If (i >= params.Count) Then
          Dim id As Guid = reader.GetGuid("ID", i)
          Dim name As String = reader.GetString("Name", i)
          Dim desc As String = reader.GetString("Description", i)
          ' Access defaults to item, becomes list when the group carries a true "List" flag, and
          ' an indexed "Access" value overrides both. An unknown code is reported and the earlier
          ' default is kept.
          Dim access As GH_ParamAccess = GH_ParamAccess.item
          If (reader.ItemExists("List") AndAlso reader.GetBoolean("List")) Then access = GH_ParamAccess.list
          If (reader.ItemExists("Access", i)) Then
            Select Case (reader.GetInt32("Access", i))
              Case 0
                access = GH_ParamAccess.item
              Case 1
                access = GH_ParamAccess.list
              Case 2
                access = GH_ParamAccess.tree
              Case Else
                reader.AddMessage(String.Format("Parameter Access flag {0} not recognized. Reverting to default.", reader.GetInt32("Access", i)), GH_Message_Type.error)
            End Select
          End If

          Dim mut As Boolean = reader.GetBoolean("Mutable", i)
          Dim opt As Boolean = reader.GetBoolean("Optional", i)

          ' An unknown type id is reported, and the parameter is instead emitted from a fixed
          ' fallback id, as the warning message states.
          Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(id)
          If (obj Is Nothing) Then
            reader.AddMessage(String.Format("Parameter {0} could not be constructed (id: {1}).", name, id), GH_Message_Type.error)
            reader.AddMessage("Component variable parameter deserialization reverted to Generic parameters.", GH_Message_Type.warning)
            obj = Instances.ComponentServer.EmitObject(New Guid("{8EC86459-BF01-4409-BAEE-174D0D2B13D0}"))
          End If

          Dim p As IGH_Param = DirectCast(obj, IGH_Param)
          p.Name = name
          p.Description = desc
          p.Access = access
          p.MutableNickName = mut
          p.Optional = opt
          params.Add(p)
        End If
      Next

      ' Walks from the end down to count so each RemoveAt leaves the remaining indices valid.
      ' Nothing is removed when the list is not longer than count.
      For i As Integer = params.Count - 1 To count Step -1
        params.RemoveAt(i)
      Next
    End Sub


    ''' <summary>
    ''' Writing all input and output parameters.
    ''' </summary>
    ''' <param name="writer">Archive to serialize into.</param>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function WriteAllParameterData(writer As GH_IWriter) As Boolean
      ' Everything goes into one "ParameterData" chunk: the counts, the per-index type ids, then
      ' one chunk per parameter holding its own data. This returns True whatever the individual
      ' parameter writes report.
      writer = writer.CreateChunk("ParameterData")
      writer.SetInt32("InputCount", Input.Count)
      writer.SetInt32("OutputCount", Output.Count)

      For i As Integer = 0 To Input.Count - 1
        writer.SetGuid("InputId", i, Input(i).ComponentGuid)
      Next
      For i As Integer = 0 To Output.Count - 1
        writer.SetGuid("OutputId", i, Output(i).ComponentGuid)
      Next

      For i As Integer = 0 To Input.Count - 1
        Dim chunk As GH_IWriter = writer.CreateChunk("InputParam", i)
        Input(i).Write(chunk)
      Next

      For i As Integer = 0 To Output.Count - 1
        Dim chunk As GH_IWriter = writer.CreateChunk("OutputParam", i)
        Output(i).Write(chunk)
      Next

      Return True
    End Function

    ''' <summary>
    ''' Reading all input and output parameters.
    ''' </summary>
    ''' <param name="reader">Archive to deserialize from.</param>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function ReadAllParameterData(reader As GH_IReader) As Boolean
      ' Starts from an empty server: Clear isolates and unregisters every existing parameter, and
      ' the document caches are dropped before new parameters arrive.
      Clear()

      Dim document = Owner.OnPingDocument()
      If (document IsNot Nothing) Then
        document.DestroyObjectTable()
        document.DestroyAttributeCache()
      End If

      reader.ChunkExists("ParamTypeData")
      ' Prefers a "ParamTypeData" group and falls back to "ParameterData", the name
      ' WriteAllParameterData uses.
      Dim grp As GH_IReader = reader.FindChunk("ParamTypeData")
      If (grp Is Nothing) Then grp = reader.FindChunk("ParameterData")
      If (grp Is Nothing) Then
        ' An archive with only the var-param layout is read through those routines and maintained,
        ' but still returns False. Read then also runs its indexed per-parameter loop over the
        ' parameters just created.
        If (reader.ChunkExists("VariableInput") OrElse reader.ChunkExists("VariableOutput")) Then
          Dim old As IGH_SyncObject = EmitSyncObject()
          Read_IGH_VarParamInputParams(reader)
          Read_IGH_VarParamOutputParams(reader)
          Sync(old)
          If (TypeOf m_owner Is IGH_VariableParameterComponent) Then
            CType(m_owner, IGH_VariableParameterComponent).VariableParameterMaintenance()
          End If
          OnParametersChanged()
          Return False
        End If
        Return False
      End If

      Dim r As Boolean = True
      Dim input_count As Integer = 0
      Dim output_count As Integer = 0
      ' Each count is looked up under an older and a newer key. The second lookup overwrites the
      ' first when present, and both absent leaves 0.
      grp.TryGetInt32("in_count", input_count)
      grp.TryGetInt32("InputCount", input_count)

      grp.TryGetInt32("out_count", output_count)
      grp.TryGetInt32("OutputCount", output_count)

      For i As Integer = 0 To input_count - 1
        Dim typeId As Guid = Guid.Empty
        ' Type ids follow the same two-key lookup. Guid.Empty, or an id the component server
        ' cannot emit, falls back to a generic object parameter and makes the result False.
        grp.TryGetGuid("in_compid", i, typeId)
        grp.TryGetGuid("InputId", i, typeId)
        Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(typeId)
        If (obj Is Nothing) Then
          grp.AddMessage("Parameter type is unknown", GH_Message_Type.error)
          r = False
          obj = New Param_GenericObject()
        End If

        ' An emitted object that is not a parameter is also replaced by a generic one, so
        ' registration below always receives an IGH_Param.
        If (TypeOf obj Is IGH_Param = False) Then
          grp.AddMessage("GUID is not of IGH_Param type", GH_Message_Type.error)
          r = False
          obj = New Param_GenericObject()
        End If

        Dim chunk As GH_IReader = grp.FindChunk("InputParam", i)
        ' A missing data chunk leaves the new parameter at its defaults but still registers it.
        ' The parameter is appended, keeping the archived order.
        If (chunk IsNot Nothing) Then r = r And obj.Read(chunk)
        r = r And RegisterInputParam(DirectCast(obj, IGH_Param))
      Next
      For i As Integer = 0 To output_count - 1
        Dim typeId As Guid = Guid.Empty
        grp.TryGetGuid("out_compid", i, typeId)
        grp.TryGetGuid("OutputId", i, typeId)
        ' Same construction, fallback and registration rules as for inputs, applied to the output
        ' entries.
        Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(typeId)
        If (obj Is Nothing) Then
          grp.AddMessage("Parameter type is unknown", GH_Message_Type.error)
          r = False
          obj = New Param_GenericObject()
        End If
        If (TypeOf obj Is IGH_Param = False) Then
          grp.AddMessage("GUID is not of IGH_Param type", GH_Message_Type.error)
          r = False
          obj = New Param_GenericObject()
        End If

        Dim chunk As GH_IReader = grp.FindChunk("OutputParam", i)
        If (chunk IsNot Nothing) Then r = r And obj.Read(chunk)
        r = r And RegisterOutputParam(DirectCast(obj, IGH_Param))
      Next

      ' After the lists are rebuilt, variable-parameter owners get to run their own maintenance.
      If (TypeOf m_owner Is IGH_VariableParameterComponent) Then
        CType(m_owner, IGH_VariableParameterComponent).VariableParameterMaintenance()
      End If

      Return r
    End Function
#End Region

    ''' <summary>
    ''' Attributes whose Read and Write succeed without touching the archive. CreateDuplicate
    ''' attaches them temporarily to parameters that have no attributes while those are serialized.
    ''' </summary>
    Public Class NullParamAttributes
      Inherits GH_Attributes(Of IGH_Param)

      Public Sub New(param As IGH_Param)
        MyBase.New(param)
      End Sub
      Public Overrides Function Read(reader As GH_IReader) As Boolean
        Return True
      End Function

      Public Overrides Function Write(writer As GH_IWriter) As Boolean
        Return True
      End Function
    End Class

#Region " IEnumerator "
    ''' <summary>
    ''' Enumerates inputs first and then outputs through a dedicated enumerator.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of IGH_Param) Implements IEnumerable(Of IGH_Param).GetEnumerator
      Return New GH_ParamEnumerator(Me)
    End Function

    ''' <summary>
    ''' The non-generic enumerator delegates to the generic one so both walk the same sequence.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Reads the owner's lists live and has no version check, so adding or removing parameters
    ''' while enumerating shifts or skips items instead of throwing.
    ''' </summary>
    Private Class GH_ParamEnumerator
      Implements IEnumerator(Of IGH_Param)

      ''' <summary>
      ''' Stores the GH_ComponentParamServer instance that owns this enumerator.
      ''' </summary>
      Private m_owner As GH_ComponentParamServer

      ''' <summary>
      ''' Stores the current index.
      ''' </summary>
      Private m_index As Integer = -1

      ''' <summary>
      ''' Dictates whether this enumerator is looping over input parameters.
      ''' </summary>
      Private m_input As Boolean = True

      ''' <summary>
      ''' Creates a new enumerator for a GH_ComponentParamServer.
      ''' </summary>
      Friend Sub New(owner As GH_ComponentParamServer)
        m_owner = owner
      End Sub

      Public ReadOnly Property Current() As IGH_Param Implements IEnumerator(Of IGH_Param).Current
        Get
          If (m_input) Then
            ' Current is only valid after MoveNext returned True; before that the index is -1 and
            ' list access throws.
            Return m_owner.m_in(m_index)
          Else
            Return m_owner.m_out(m_index)
          End If
        End Get
      End Property

      Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
        Get
          Return Me.Current
        End Get
      End Property

      ''' <summary>
      ''' Walks indices through the inputs and, on passing their end, restarts at 0 on the outputs.
      ''' For example, with 2 inputs and 1 output the calls yield in(0), in(1), out(0) and then
      ''' False. With no inputs the first call goes straight to out(0).
      ''' </summary>
      Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        m_index += 1
        If (m_input AndAlso m_index >= m_owner.m_in.Count) Then
          m_index = 0
          m_input = False
        End If
        If (m_input = False AndAlso m_index >= m_owner.m_out.Count) Then Return False

        Return True
      End Function

      Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        ' Resets to the state before the first input.
        m_index = -1
        m_input = True
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
        ' There are no resources to release; the enumerator only calls SuppressFinalize.
        GC.SuppressFinalize(Me)
      End Sub
    End Class

#End Region

  End Class

End Namespace
