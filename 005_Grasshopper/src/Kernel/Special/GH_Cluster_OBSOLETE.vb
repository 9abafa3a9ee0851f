' Wraps a nested GH_Document as a single component: the cluster owns the internal document,
' exposes one outer parameter per input or output hook in it, and solves it as part of its own
' solution. CreateFromDocument adopts a whole document and builds parameters from hooks already in
' it. CreateFromSelection copies the selected objects of an outer document, compares connectivity
' inside and outside the copy, inserts new hooks where wires cross over, and rewires outer
' recipients to the new outputs. The lists m_input_ids and m_output_ids pair each outer parameter,
' by index, with the instance id of its hook inside m_doc, and SortParameters, SolveInstance,
' Write and Read all rely on that pairing. Preview, bake and lock state are forwarded to the
' objects of the internal document.
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI
Imports My.Resources
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino
Imports Rhino.Runtime

Imports GH_IO.Serialization
Imports System.Windows.Forms
Imports System.Drawing
Namespace Grasshopper.Kernel.Special
  Public Class GH_Cluster_OBSOLETE
    Inherits GH_Component
    Implements IGH_DocumentOwner


    Sub New()
      MyBase.New("Cluster", "Cluster", "Contains a cluster of Grasshopper components", "Params", "Util")
    End Sub

    ''' <summary>
    ''' Registers no parameters; the inputs and outputs are built at runtime from the hooks in the
    ''' internal document.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)

    End Sub

    ''' <summary>
    ''' Uses cluster-specific attributes; CreateFromDocument and CreateFromSelection call this
    ''' lazily before they lay out and centre the component.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ClusterAttributes_OBSOLETE(Me)
    End Sub


    ''' <summary>
    ''' Hidden exposure keeps this component out of the panels, so instances come from the Create
    ''' methods or from reading a file.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Fixed id that identifies this component type when files are read.
        Return New Guid("{865C8275-D9DB-4b9a-92D4-883EF3B00B4A}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Obj_Cluster_24x24
      End Get
    End Property


    ''' <summary>
    ''' Nested document this cluster owns and solves; while it is Nothing, every preview, bake and
    ''' solve member returns early or empty.
    ''' </summary>
    Private m_doc As GH_Document

#Region "Offline inputs and outputs"
    ''' <summary>
    ''' Instance ids of the hook objects inside m_doc; entry i belongs to Params.Input(i) or
    ''' Params.Output(i), so both lists must change in step with the parameter lists.
    ''' </summary>
    Private m_input_ids, m_output_ids As New List(Of Guid)
#End Region

    Public ReadOnly Property InternalDocument As GH_Document
      Get
        Return m_doc
      End Get
    End Property

    ''' <summary>
    ''' Author metadata starts empty rather than Nothing, is edited through the properties dialog
    ''' and round-trips through Write and Read.
    ''' </summary>
    Private m_authorName As String = String.Empty, m_authorCompany As String = String.Empty
    Private m_authorContact As String = String.Empty, m_authorCopyright As String = String.Empty

    Public Property AuthorName As String
      Get
        Return m_authorName
      End Get
      Set(value As String)
        m_authorName = value
      End Set
    End Property

    Public Property AuthorCompany As String
      Get
        Return m_authorCompany
      End Get
      Set(value As String)
        m_authorCompany = value
      End Set
    End Property

    Public Property AuthorContact As String
      Get
        Return m_authorContact
      End Get
      Set(value As String)
        m_authorContact = value
      End Set
    End Property

    Public Property AuthorCopyright As String
      Get
        Return m_authorCopyright
      End Get
      Set(value As String)
        m_authorCopyright = value
      End Set
    End Property

    Public Overrides Property Locked As Boolean
      Get
        Return MyBase.Locked
      End Get
      Set(value As Boolean)
        ' Xor is True only when the new value differs, so setting the same value again does
        ' nothing; e.g. Locked = True while already locked leaves the internal context untouched.
        If (Me.Locked Xor value) Then
          MyBase.Locked = value

          ' The internal document receives a Lock or Unlock context so its own objects follow the
          ' cluster's lock state.
          If (Not m_doc Is Nothing) Then
            If (value) Then
              m_doc.Context = GH_DocumentContext.Lock
            Else
              m_doc.Context = GH_DocumentContext.Unlock
            End If
          End If
        End If
      End Set
    End Property

    ''' <summary>
    ''' Clears the outer parameters and both id lists together so the index pairing starts empty;
    ''' called before every rebuild or read.
    ''' </summary>
    Private Sub WipeParameterCaches()
      Params.Clear()

      m_input_ids.Clear()
      m_output_ids.Clear()
    End Sub

    ''' <summary>
    ''' Adopts doc itself as the internal document, without copying it, and builds outer parameters
    ''' only from the input and output hooks already present in it. Returns True even for an empty
    ''' document, in which case the cluster has no parameters and is not recentred.
    ''' </summary>
    Public Function CreateFromDocument(doc As GH_Document) As Boolean
      If (doc Is Nothing) Then Throw New ArgumentNullException("doc")

      WipeParameterCaches()

      ' Any previous internal document is told it is closing before being replaced.
      If (Not m_doc Is Nothing) Then
        m_doc.Context = GH_DocumentContext.Close
        m_doc = Nothing
      End If

      m_doc = doc
      m_doc.Owner = Me
      m_doc.Nested = True
      m_doc.DestroyProxySources()

      If (m_doc.ObjectCount = 0) Then Return True

      CreateAllInputs()
      CreateAllOutputs()
      SortParameters()

      ' Attributes must exist and be laid out before Bounds is meaningful for the centring below.
      If (m_attributes Is Nothing) Then CreateAttributes()
      Attributes.ExpireLayout()
      Attributes.PerformLayout()

      ' Moves the cluster so its centre sits on the centre of the adopted objects: old bounds Left
      ' 100, Right 300 give centre 200, new bounds Left 0, Right 50 give centre 25, so dX = 175.
      ' The layout is expired again because the pivot changed.
      Dim oldBounds As RectangleF = doc.BoundingBox(False)
      Dim newBounds As RectangleF = Attributes.Bounds

      Dim dX As Single = 0.5F * (oldBounds.Left + oldBounds.Right) - 0.5F * (newBounds.Left + newBounds.Right)
      Dim dY As Single = 0.5F * (oldBounds.Top + oldBounds.Bottom) - 0.5F * (newBounds.Top + newBounds.Bottom)
      Attributes.Pivot += New SizeF(dX, dY)
      Attributes.ExpireLayout()

      Return True
    End Function

    ''' <summary>
    ''' Copies the selected objects of doc into a fresh internal document; doc keeps its objects,
    ''' and only its wires are changed later by CreateOutput. Returns False when the copy or paste
    ''' fails or yields no document.
    ''' </summary>
    Public Function CreateFromSelection(doc As GH_Document) As Boolean

      If (doc Is Nothing) Then Throw New ArgumentNullException("doc")

      WipeParameterCaches()

      If (Not m_doc Is Nothing) Then
        m_doc.Context = GH_DocumentContext.Close
        m_doc = Nothing
      End If

      'Stash a copy of the selected objects in a buffer.
      Dim temp As New GH_DocumentIO(doc)

      'Scenario #1
      ' 1. The Document Context should be Local.
      ' 2. Create new internal document.
      ' 3. Follow procedure as if we are reading the buffer.
      If Not temp.Copy(GH_ClipboardType.Local, True) Then Return False
      If Not temp.Paste(GH_ClipboardType.Local) Then Return False

      ' The pasted document, not doc, becomes the internal document owned by this cluster.
      m_doc = temp.Document
      If (m_doc Is Nothing) Then Return False

      m_doc.Owner = Me
      m_doc.DestroyProxySources()

      If (m_doc.ObjectCount = 0) Then Return True

      ' 4. Diff internal document with external document.
      ' 5. Create cluster inputs.
      Dim internal_diagram As GH_ConnectivityDiagram = m_doc.CreateConnectivityDiagram
      ' Both diagrams are built before any hook is inserted, so the disparity compares the pasted
      ' objects with the outer document as they stood after the paste.
      Dim external_diagram As GH_ConnectivityDiagram = doc.CreateConnectivityDiagram
      Dim disparity As New GH_ConnectivityDisparity(external_diagram, internal_diagram)

      ' Inputs are created before outputs, and SortParameters then reorders both by the vertical
      ' position of their hooks.
      CreateAllInputs(m_doc, doc, disparity)
      CreateAllOutputs(m_doc, doc, disparity)
      SortParameters()

      If (m_attributes Is Nothing) Then CreateAttributes()
      Attributes.ExpireLayout()
      Attributes.PerformLayout()

      ' Same centring arithmetic as CreateFromDocument, but the outer bounds are measured with
      ' BoundingBox(True).
      Dim oldBounds As RectangleF = doc.BoundingBox(True)
      Dim newBounds As RectangleF = Attributes.Bounds

      Dim dX As Single = 0.5F * (oldBounds.Left + oldBounds.Right) - 0.5F * (newBounds.Left + newBounds.Right)
      Dim dY As Single = 0.5F * (oldBounds.Top + oldBounds.Bottom) - 0.5F * (newBounds.Top + newBounds.Bottom)
      Attributes.Pivot += New SizeF(dX, dY)
      Attributes.ExpireLayout()

      Return True

    End Function

    ''' <summary>
    ''' Every input hook already inside m_doc becomes one outer input with no sources, in document
    ''' order.
    ''' </summary>
    Private Sub CreateAllInputs()
      For Each obj As IGH_DocumentObject In m_doc.Objects
        If (obj.ComponentGuid = GH_ClusterInputHook.ObjID) Then CreateInput(obj, Nothing)
      Next
    End Sub
    ''' <summary>
    ''' Walks the disparity's sub nodes and considers only non-floating, non-output parameters found
    ''' in the internal document. An existing input hook is used as is; for any other parameter, new
    ''' hooks are inserted only where external sources exist.
    ''' </summary>
    Private Sub CreateAllInputs(ByVal document As GH_Document, ByVal container As GH_Document, ByVal diagram As GH_ConnectivityDisparity)
      For Each guid As Guid In diagram.SubNodes
        Dim internal_param As IGH_Param = document.FindParameter(guid)
        If (internal_param Is Nothing) Then Continue For
        If (internal_param.Kind = GH_ParamKind.floating) Then Continue For   'Ignore floating parameters
        If (internal_param.Kind = GH_ParamKind.output) Then Continue For     'Ignore output parameters

        If internal_param.ComponentGuid = GH_ClusterInputHook.ObjID Then
          'Handle cluster input
          CreateInput(internal_param, Nothing)
        Else
          'Handle internal param
          'Look for external links.
          Dim external_sources As List(Of Guid) = diagram.ExternalInputs(guid)
          ' Example: external sources {A, B} with no internal sources give one hook fed by both A
          ' and B; external {A, B} plus any internal source give two hooks, one wired to A and one
          ' to B.
          Dim internal_sources As List(Of Guid) = diagram.InternalInputs(guid)
          ' If there are no external inputs, do nothing.
          If external_sources.Count = 0 Then Continue For
          ' If there are no conflicts, create one input using all the merged parameters.
          If internal_sources.Count = 0 Then
            Dim nhook_param As New GH_ClusterInputHook(internal_param)
            ' New hooks are added to the internal document before CreateInput records their ids,
            ' so FindParameter can resolve them later in SortParameters and SolveInstance.
            m_doc.AddObject(nhook_param, False, Integer.MaxValue)

            Dim merged_sources As New List(Of IGH_Param)
            For Each guid2 As Guid In external_sources
              merged_sources.Add(container.FindParameter(guid2))
            Next

            CreateInput(nhook_param, merged_sources)
          Else
            ' If you have a conflict, duplicate the target parameter for each external source.
            For Each guid2 As Guid In external_sources
              Dim nhook_param As New GH_ClusterInputHook(internal_param)
              m_doc.AddObject(nhook_param, False, Integer.MaxValue)

              CreateInput(nhook_param, New IGH_Param() {container.FindParameter(guid2)})
            Next
          End If
        End If
      Next
    End Sub
    ''' <summary>
    ''' Builds one outer input for a hook: a duplicate of the hook's single recipient, an emitted
    ''' parameter of the type all recipients share, or a generic object parameter numbered after the
    ''' existing inputs. Custom names set on the hook override whatever was chosen.
    ''' </summary>
    Private Sub CreateInput(ByVal hook As GH_ClusterInputHook, ByVal sources As IEnumerable(Of IGH_Param))
      Dim ip As IGH_Param = Nothing
      Dim recipientCount As Integer = hook.Recipients.Count
      Select Case recipientCount
        Case 0
        Case 1
          ip = GH_ComponentParamServer.CreateDuplicate(hook.Recipients(0))
        Case Else
          Dim shared_id As Guid = SharedTypeIDs(hook.Recipients)
          If shared_id <> Guid.Empty Then
            Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(shared_id)
            If (Not obj Is Nothing) AndAlso (TypeOf obj Is IGH_Param) Then
              ip = DirectCast(obj, IGH_Param)
              ' The emitted parameter takes its labels from the first recipient.
              ip.Name = hook.Recipients(0).Name
              ip.NickName = hook.Recipients(0).NickName
              ip.Description = hook.Recipients(0).Description
            End If
          End If
      End Select
      If ip Is Nothing Then
        'This happens if there are no sources, or if the sources don't have a mutual type
        ip = New Grasshopper.Kernel.Parameters.Param_GenericObject
        ' Numbering uses the current input count, so a fallback created when two inputs exist
        ' becomes Input 3 and in 3.
        ip.Name = String.Format("Input {0}", Params.Input.Count + 1)
        ip.NickName = String.Format("in {0}", Params.Input.Count + 1)
        ip.Description = "Cluster input parameter"
      End If

      ' A fresh instance id keeps a duplicated parameter from sharing the id of the internal
      ' recipient it was copied from.
      ip.NewInstanceGuid()
      If (Not String.IsNullOrEmpty(hook.CustomName)) Then ip.Name = hook.CustomName
      If (Not String.IsNullOrEmpty(hook.CustomNickName)) Then ip.NickName = hook.CustomNickName
      If (Not String.IsNullOrEmpty(hook.CustomDescription)) Then ip.Description = hook.CustomDescription

      If (Not sources Is Nothing) Then
        For Each src As IGH_Param In sources
          ip.AddSource(src)
        Next
      End If

      ' Registration and id append happen together so Params.Input(i) stays paired with
      ' m_input_ids(i).
      Params.RegisterInputParam(ip)
      m_input_ids.Add(hook.InstanceGuid)
    End Sub

    ''' <summary>
    ''' Every output hook already inside m_doc becomes one outer output with no recipients, in
    ''' document order.
    ''' </summary>
    Private Sub CreateAllOutputs()
      For Each obj As IGH_DocumentObject In m_doc.Objects
        If (obj.ComponentGuid = GH_ClusterOutputHook.ObjID) Then CreateOutput(obj, Nothing)
      Next
    End Sub
    ''' <summary>
    ''' Mirrors CreateAllInputs for outputs: only non-floating, non-input parameters, existing
    ''' output hooks used as is, and one new gateway hook for each internal parameter that has
    ''' external recipients.
    ''' </summary>
    Private Sub CreateAllOutputs(ByVal document As GH_Document, ByVal container As GH_Document, ByVal diagram As GH_ConnectivityDisparity)
      For Each guid As Guid In diagram.SubNodes
        Dim internal_param As IGH_Param = document.FindParameter(guid)
        If (internal_param Is Nothing) Then Continue For
        If (internal_param.Kind = GH_ParamKind.floating) Then Continue For   'Ignore floating parameters
        If (internal_param.Kind = GH_ParamKind.input) Then Continue For      'Ignore input parameters

        If internal_param.ComponentGuid = GH_ClusterOutputHook.ObjID Then
          'Handle cluster output
          CreateOutput(internal_param, Nothing)
        Else
          Dim external_recipients As List(Of Guid) = diagram.ExternalOutputs(guid)
          If (0 = external_recipients.Count) Then Continue For

          Dim gateway As New GH_ClusterOutputHook(internal_param)
          m_doc.AddObject(gateway, False, Integer.MaxValue)
          ' The gateway's only source is the internal parameter, so CreateOutput duplicates that
          ' parameter's type and later redirects outer recipients away from it.
          gateway.AddSource(internal_param)

          Dim list As New List(Of IGH_Param)
          For Each recipient As Guid In external_recipients
            list.Add(container.FindParameter(recipient))
          Next

          CreateOutput(gateway, list)
        End If
      Next
    End Sub
    ''' <summary>
    ''' Builds one outer output from the gateway's sources the same way CreateInput uses recipients,
    ''' then, for each outer recipient, replaces any wire from a gateway source with a wire from the
    ''' new output.
    ''' </summary>
    Private Sub CreateOutput(ByVal gateway As GH_ClusterOutputHook, ByVal recipients As IEnumerable(Of IGH_Param))
      Dim op As IGH_Param = Nothing
      Dim SourceCount As Integer = gateway.Sources.Count
      Select Case SourceCount
        Case 0
        Case 1
          op = GH_ComponentParamServer.CreateDuplicate(gateway.Sources(0))
        Case Else
          Dim shared_id As Guid = SharedTypeIDs(gateway.Sources)
          If shared_id <> Guid.Empty Then
            Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(shared_id)
            If (Not obj Is Nothing) AndAlso (TypeOf obj Is IGH_Param) Then
              op = DirectCast(obj, IGH_Param)
              op.Name = gateway.Sources(0).Name
              op.NickName = gateway.Sources(0).NickName
              op.Description = gateway.Sources(0).Description
            End If
          End If
      End Select
      If op Is Nothing Then
        'This happens if there are no sources, or if the sources don't have a mutual type
        op = New Grasshopper.Kernel.Parameters.Param_GenericObject
        op.Name = String.Format("Output {0}", Params.Output.Count + 1)
        op.NickName = String.Format("out {0}", Params.Output.Count + 1)
        op.Description = "Cluster output parameter"
      End If

      op.NewInstanceGuid()
      If (Not String.IsNullOrEmpty(gateway.CustomName)) Then op.Name = gateway.CustomName
      If (Not String.IsNullOrEmpty(gateway.CustomNickName)) Then op.NickName = gateway.CustomNickName
      If (Not String.IsNullOrEmpty(gateway.CustomDescription)) Then op.Description = gateway.CustomDescription

      Params.RegisterOutputParam(op)
      m_output_ids.Add(gateway.InstanceGuid)

      ' Example: outer recipient R fed by internal parameter P, with gateway source P, gets
      ' R.ReplaceSource(P's id, op), so R now reads from the cluster output.
      If (Not recipients Is Nothing) Then
        For Each recipient As IGH_Param In recipients
          For Each source As IGH_Param In gateway.Sources
            recipient.ReplaceSource(source.InstanceGuid, op)
          Next
        Next
      End If
    End Sub

    ''' <summary>
    ''' Returns the component id shared by every parameter, or Guid.Empty for Nothing, an empty
    ''' sequence or any mismatch: ids [A, A] give A, [A, A, B] give Empty.
    ''' </summary>
    Private Shared Function SharedTypeIDs(params As IEnumerable(Of IGH_Param)) As Guid
      Dim shared_id As Guid = Guid.Empty
      If (Not params Is Nothing) Then
        For Each param As IGH_Param In params
          If shared_id = Guid.Empty Then
            shared_id = param.ComponentGuid
          Else
            If shared_id <> param.ComponentGuid Then Return Guid.Empty
          End If
        Next
      End If
      Return shared_id
    End Function
    ''' <summary>
    ''' Orders the outer parameters top to bottom by the Y pivot of their hooks inside m_doc, and
    ''' reorders the id lists with the same keys so the index pairing survives. Does nothing if
    ''' either id list already disagrees in length with its parameter list.
    ''' </summary>
    Private Sub SortParameters()
      If Me.m_doc Is Nothing Then Return

      If Params.Input.Count <> Me.m_input_ids.Count Then Return
      If Params.Output.Count <> Me.m_output_ids.Count Then Return

      If (Params.Input.Count > 0) Then

        Dim input_spec As New List(Of Double)
        For p = 0 To m_input_ids.Count - 1
          Dim ip_guid As Guid = m_input_ids(p)
          Dim ip As IGH_Param = Me.m_doc.FindParameter(ip_guid)
          If ip Is Nothing Then
            ' A hook that cannot be found gets a huge key so it sorts last.
            input_spec.Add(1.0E+200)
          Else
            input_spec.Add(ip.Attributes.Pivot.Y)
          End If
        Next
        ' Example: hook pivots Y 40 and 10 plus one missing hook give keys 40, 10, 1e200, so the
        ' order becomes second, first, third.
        Params.SortInput(input_spec.ToArray)

        Dim input_guids As Guid() = Me.m_input_ids.ToArray
        ' A separate array from ToArray is sorted, leaving input_spec untouched, while the guids
        ' are rearranged in step with their keys.
        Array.Sort(input_spec.ToArray, input_guids)

        Me.m_input_ids.Clear()
        Me.m_input_ids.AddRange(input_guids)
      End If


      If (Params.Output.Count > 0) Then

        Dim output_spec As New List(Of Double)
        For p = 0 To m_output_ids.Count - 1
          Dim op_guid As Guid = m_output_ids(p)
          Dim op As IGH_Param = Me.m_doc.FindParameter(op_guid)
          If op Is Nothing Then
            output_spec.Add(1.0E+200)
          Else
            output_spec.Add(op.Attributes.Pivot.Y)
          End If
        Next
        Params.SortOutput(output_spec.ToArray)

        Dim output_guids As Guid() = Me.m_output_ids.ToArray
        Array.Sort(output_spec.ToArray, output_guids)

        Me.m_output_ids.Clear()
        Me.m_output_ids.AddRange(output_guids)
      End If


    End Sub

    ''' <summary>
    ''' Runs the whole internal document once per solution: data is copied into the input hooks,
    ''' m_doc is solved, and the output hooks' data is copied to the outer outputs.
    ''' </summary>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)

      ' Gap logic is disabled and only iteration 0 does work, so the full data trees are moved in
      ' one pass instead of item by item.
      DA.DisableGapLogic()

      If (DA.Iteration > 0) Then Return
      If (Me.m_doc Is Nothing) Then Return

      '0. Check that every input and output parameter has already been accounted for.
      If (Params.Input.Count <> m_input_ids.Count) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input parameter list does not match reference list")
        Return
      End If
      If (Params.Output.Count <> m_output_ids.Count) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Output parameter list does not match reference list")
        Return
      End If

      '1. Transfer volatile data from inputs to internal hooks.
      For i As Integer = 0 To Params.Input.Count - 1
        Dim proxy As IGH_Param = Me.m_doc.FindParameter(m_input_ids(i))
        If (proxy Is Nothing) Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Remote input parameter could not be found")
          Continue For
        End If

        Dim external As IGH_Param = Params.Input(i)
        If (external Is Nothing) Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Local input parameter could not be found")
          Continue For
        End If

        ' The hook is expired and emptied before the new tree is added, so data from an earlier
        ' solution cannot accumulate.
        proxy.ExpireSolution(False)
        proxy.ClearData()
        ' Empty incoming data is not merged; an error is reported only when a non-empty merge
        ' fails.
        If Not external.VolatileData.IsEmpty AndAlso Not proxy.AddVolatileDataTree(external.VolatileData) Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Volatile data merge failed")
      Next

      '2. Solve internal model completely.
      m_doc.Enabled = True
      ' The internal document is enabled just for this solve and disabled again afterwards.
      m_doc.NewSolution(False)
      m_doc.Enabled = False

      '3. Transfer volatile data from internal hooks to output parameters.
      For i As Integer = 0 To Params.Output.Count - 1
        Dim proxy As IGH_Param = Me.m_doc.FindParameter(m_output_ids(i))
        If (proxy Is Nothing) Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Remote output parameter could not be found")
          Continue For
        End If

        Dim external As IGH_Param = Params.Output(i)
        If (external Is Nothing) Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Local output parameter could not be found")
          Continue For
        End If

        ' The whole tree is appended to the outer output; lookup failures for one output are
        ' reported and skipped without stopping the others.
        external.AddVolatileDataTree(proxy.VolatileData)
      Next

    End Sub


    ''' <summary>
    ''' Writes the internal document into its own chunk only when it exists, while author fields,
    ''' the id lists and parameter data are always written; Read expects this layout.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If Not Me.m_doc Is Nothing Then
        Dim chunk As GH_IWriter = writer.CreateChunk("InternalDocument")
        Me.m_doc.Write(chunk)

      End If

      writer.SetString("AuthorName", m_authorName)
      writer.SetString("AuthorCompany", m_authorCompany)
      writer.SetString("AuthorContact", m_authorContact)
      writer.SetString("AuthorCopyright", m_authorCopyright)

      writer.SetInt32("ClusterInputCount", Me.m_input_ids.Count)
      writer.SetInt32("ClusterOutputCount", Me.m_output_ids.Count)
      ' Ids are stored as indexed items so Read restores them in the same order, keeping the
      ' pairing with the parameters.
      For i As Integer = 0 To Me.m_input_ids.Count - 1
        writer.SetGuid("ClusterInput", i, Me.m_input_ids(i))
      Next
      For i As Integer = 0 To Me.m_output_ids.Count - 1
        writer.SetGuid("ClusterOutput", i, Me.m_output_ids(i))
      Next

      Me.Params.WriteAllParameterData(writer)

      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Starts from an empty state and rebuilds the outer parameters from stored parameter data,
    ''' then reads the author fields and internal document. The id lists are filled only when the
    ''' InternalDocument chunk is present; a failed internal read leaves m_doc Nothing but still
    ''' reads the ids.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Me.m_doc = Nothing
      WipeParameterCaches()

      ' Attributes exist before parameter data is read.
      If (m_attributes Is Nothing) Then CreateAttributes()

      If Not Me.Params.ReadAllParameterData(reader) Then Return False
      Me.Params.OnParametersChanged()

      reader.TryGetString("AuthorName", Me.m_authorName)
      reader.TryGetString("AuthorCompany", Me.m_authorCompany)
      reader.TryGetString("AuthorContact", Me.m_authorContact)
      reader.TryGetString("AuthorCopyright", Me.m_authorCopyright)

      Dim cluster As GH_IReader = reader.FindChunk("InternalDocument")
      If Not cluster Is Nothing Then
        m_doc = New GH_Document()
        m_doc.Owner = Me

        If Not m_doc.Read(cluster) Then
          reader.AddMessage("Cluster deserialization failed", GH_Message_Type.error)
          m_doc = Nothing
        End If

        If (Not m_doc Is Nothing) Then m_doc.Owner = Me

        ' GetInt32 is used here, unlike TryGetString for the author fields, so the counts are
        ' expected whenever the chunk is present.
        Dim i_count As Integer = reader.GetInt32("ClusterInputCount")
        Dim o_count As Integer = reader.GetInt32("ClusterOutputCount")

        For i As Integer = 0 To i_count - 1
          m_input_ids.Add(reader.GetGuid("ClusterInput", i))
        Next

        For i As Integer = 0 To o_count - 1
          m_output_ids.Add(reader.GetGuid("ClusterOutput", i))
        Next

      End If

      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Adds an Open Cluster item enabled only when an internal document exists, then one submenu
    ''' per outer input and output holding that parameter's own menu items.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      GH_DocumentObject.Menu_AppendItem(menu, "Open Cluster", AddressOf Menu_InsertInternalDoc, m_doc IsNot Nothing, False)

      If (Params.Input.Count > 0) Then
        GH_DocumentObject.Menu_AppendSeparator(menu)
        For Each ip As IGH_Param In Params.Input
          Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, String.Format("Input: {0}", ip.NickName), Nothing)
          ip.AppendMenuItems(item.DropDown)
        Next
      End If
      If (Params.Output.Count > 0) Then
        GH_DocumentObject.Menu_AppendSeparator(menu)
        For Each op As IGH_Param In Params.Output
          Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, String.Format("Output: {0}", op.NickName), Nothing)
          op.AppendMenuItems(item.DropDown)
        Next
      End If
    End Sub
    ''' <summary>
    ''' Copies the internal document through the local clipboard buffer and opens the pasted
    ''' document on the active canvas; returns silently if any step fails.
    ''' </summary>
    Private Sub Menu_InsertInternalDoc(sender As Object, e As EventArgs)
      If (m_doc Is Nothing) Then Return
      Dim temp As New GH_DocumentIO(m_doc)
      If Not temp.Copy(GH_ClipboardType.Local, False) Then Return
      If Not temp.Paste(GH_ClipboardType.Local) Then Return

      Instances.DocumentServer.AddDocument(temp.Document)
      Instances.ActiveCanvas.Document = temp.Document
    End Sub

    ''' <summary>
    ''' Shows a modal editor prefilled with the current labels, icon and author fields. Only on OK
    ''' is an undo record made, before any value changes, so undo restores the old values; the icon
    ''' is overridden only if the dialog reports it modified.
    ''' </summary>
    Public Sub DisplayClusterPropertiesEditor()
      Dim properties As New GH_ClusterPropertiesEditor

      GH_WindowsFormUtil.CenterFormOnCursor(properties, True)

      properties.txtName.Text = Name
      properties.txtNickName.Text = NickName
      properties.txtDescription.Text = Description
      properties.iconPicker.Icon = Icon_24x24
      properties.txtAuthor.Text = AuthorName
      properties.txtCompany.Text = AuthorCompany
      properties.txtAddress.Text = AuthorContact
      properties.txtCopyright.Text = AuthorCopyright

      Dim rc As DialogResult = properties.ShowDialog(Instances.DocumentEditor)

      If rc = DialogResult.OK Then
        RecordUndoEvent("Cluster Properties")

        Name = properties.txtName.Text
        NickName = properties.txtNickName.Text
        Description = properties.txtDescription.Text

        AuthorName = properties.txtAuthor.Text
        AuthorCompany = properties.txtCompany.Text
        AuthorContact = properties.txtAddress.Text
        AuthorCopyright = properties.txtCopyright.Text

        If properties.IconModified Then
          SetIconOverride(properties.iconPicker.Icon)
        End If

        Instances.RedrawCanvas()
      End If
      ' Reached after both OK and cancel, so the dialog is disposed either way.
      properties.Dispose()
    End Sub

#Region "IGH_PreviewObject"
    ''' <summary>
    ''' True as soon as any internal preview object is preview capable; False when there is no
    ''' internal document.
    ''' </summary>
    Public Overrides ReadOnly Property IsPreviewCapable As Boolean
      Get
        If (m_doc Is Nothing) Then Return False
        For Each obj As IGH_DocumentObject In m_doc.Objects
          If (TypeOf obj Is IGH_PreviewObject) Then
            Dim PObj As IGH_PreviewObject = CType(obj, IGH_PreviewObject)
            If PObj.IsPreviewCapable Then Return True
          End If
        Next

        Return False
      End Get
    End Property

    ''' <summary>
    ''' Draws each non-hidden internal preview object, so the hidden state inside the cluster
    ''' decides what it shows.
    ''' </summary>
    Public Overrides Sub DrawViewportWires(ByVal args As IGH_PreviewArgs)
      If (Not m_doc Is Nothing) Then
        For Each obj As IGH_DocumentObject In m_doc.Objects
          If (TypeOf obj Is IGH_PreviewObject) Then
            Dim PObj As IGH_PreviewObject = CType(obj, IGH_PreviewObject)
            If (PObj.Hidden = False) Then PObj.DrawViewportWires(args)
          End If
        Next
      End If
    End Sub
    Public Overrides Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs)
      If (Not m_doc Is Nothing) Then
        For Each obj As IGH_DocumentObject In m_doc.Objects
          If (TypeOf obj Is IGH_PreviewObject) Then
            Dim PObj As IGH_PreviewObject = CType(obj, IGH_PreviewObject)
            If (PObj.Hidden = False) Then PObj.DrawViewportMeshes(args)
          End If
        Next
      End If
    End Sub
    ''' <summary>
    ''' Union of the clipping boxes of non-hidden internal preview objects; stays Empty when there
    ''' are none.
    ''' </summary>
    Public Overrides ReadOnly Property ClippingBox As BoundingBox
      Get
        Dim box As BoundingBox = BoundingBox.Empty

        If (Not m_doc Is Nothing) Then
          For Each obj As IGH_DocumentObject In m_doc.Objects
            If (TypeOf obj Is IGH_PreviewObject) Then
              Dim PObj As IGH_PreviewObject = CType(obj, IGH_PreviewObject)
              If (PObj.Hidden = False) Then box.Union(PObj.ClippingBox)
            End If
          Next
        End If

        Return box
      End Get
    End Property
#End Region
#Region "IGH_BakeAwareObject"
    ''' <summary>
    ''' True as soon as any internal bake-aware object can bake; False when there is no internal
    ''' document.
    ''' </summary>
    Public Overrides ReadOnly Property IsBakeCapable As Boolean
      Get
        If (m_doc Is Nothing) Then Return False
        For Each obj As IGH_DocumentObject In m_doc.Objects
          If (TypeOf obj Is IGH_BakeAwareObject) Then
            Dim BObj As IGH_BakeAwareObject = CType(obj, IGH_BakeAwareObject)
            If BObj.IsBakeCapable Then Return True
          End If
        Next

        Return False
      End Get
    End Property
    ''' <summary>
    ''' Delegates with Nothing attributes.
    ''' </summary>
    Public Overrides Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid))
      Me.BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Overrides Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid))
      If (Not m_doc Is Nothing) Then
        For Each obj As IGH_DocumentObject In m_doc.Objects
          If (TypeOf obj Is IGH_BakeAwareObject) Then
            ' Bake-aware objects that are not preview objects always bake; preview objects bake
            ' only when not hidden.
            If (Not TypeOf obj Is IGH_PreviewObject OrElse Not CType(obj, IGH_PreviewObject).Hidden) Then
              CType(obj, IGH_BakeAwareObject).BakeGeometry(doc, att, obj_ids)
            End If
          End If
        Next
      End If
    End Sub
#End Region

#Region "IGH_DocumentOwner"
    ''' <summary>
    ''' Left empty, so the cluster takes no action when its internal document closes or changes.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub DocumentClosed(document As GH_Document) Implements IGH_DocumentOwner.DocumentClosed

    End Sub
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub DocumentModified(document As GH_Document) Implements IGH_DocumentOwner.DocumentModified

    End Sub

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Function OwnerDocument() As GH_Document Implements IGH_DocumentOwner.OwnerDocument
      ' The owner document of the internal document is the document this cluster sits in, found by
      ' OnPingDocument.
      Return MyBase.OnPingDocument
    End Function
#End Region


  End Class
End Namespace
