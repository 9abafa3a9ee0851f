' Wraps an inner document as a single component. The inner document is held in m_doc, and two GUID
' lists name the inner parameters that act as its inputs and outputs. Position i in m_in or m_out
' pairs with input or output i of this component. One string parameter is registered per listed
' GUID, so the lists must be filled before registration. Write and Read store the inner document
' in an "InternalDocument" chunk together with counted GUID lists. SolveInstance pushes local
' input data into the inner parameters, runs a solution on the inner document, and then looks up
' the output pairs.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Resizable attributes with a 50 by 50 minimum and a 6-pixel sizing border on every side.
  ''' </summary>
  Public Class GH_ClusterObjectAttributes
    Inherits Grasshopper.Kernel.Attributes.GH_ResizableAttributes(Of GH_ClusterObject)

    Public Sub New(ByVal owner As GH_ClusterObject)
      MyBase.New(owner)
    End Sub

    Protected Overrides ReadOnly Property MinimumSize() As System.Drawing.Size
      Get
        Return New Size(50, 50)
      End Get
    End Property
    Protected Overrides ReadOnly Property SizingBorders() As System.Windows.Forms.Padding
      Get
        Return New Padding(6)
      End Get
    End Property

    ''' <summary>
    ''' Empty, so this class adds no layout step of its own.
    ''' </summary>
    Protected Overrides Sub Layout_Internal()
    End Sub

  End Class

  Public Class GH_ClusterObject
    Inherits GH_Component

    ''' <summary>
    ''' Inner document. While it is Nothing, registration and solving both return early.
    ''' </summary>
    Private m_doc As GH_Document
    ''' <summary>
    ''' Instance ids of inner input parameters, in the same order as this component's inputs.
    ''' </summary>
    Private m_in As New List(Of Guid)
    ''' <summary>
    ''' Instance ids of inner output parameters, in the same order as this component's outputs.
    ''' </summary>
    Private m_out As New List(Of Guid)

    Public Sub New()
      MyBase.New("Cluster", "Cluster", "Contains a cluster of Grasshopper components", "Params", "Special")
    End Sub

    ''' <summary>
    ''' The instance id is set to Guid.Empty while harvesting runs, and a fresh one is issued only
    ''' at the end. Harvesting runs before PostConstructor, so m_doc is already assigned when the
    ''' parameter managers are consulted.
    ''' </summary>
    Public Sub New(ByVal doc As GH_Document, ByVal objs As Generic.List(Of Guid))
      NewInstanceGuid(Guid.Empty)
      Name = "Cluster"
      NickName = "Cluster"
      Description = "Constains a cluster of Grasshopper components"
      Category = "Params"
      SubCategory = "Special"

      Call HarvestObjectsFromDocument(doc, objs)
      Me.PostConstructor()
      NewInstanceGuid()
    End Sub

    ''' <summary>
    ''' One string input per id, using the id's text as the fourth argument. An empty list gives no
    ''' inputs.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      If (m_doc Is Nothing) Then Return
      If (m_in Is Nothing) Then Return

      For Each id As Guid In m_in
        pManager.Register_StringParam("in", "in", "input", id.ToString)
      Next

    End Sub
    ''' <summary>
    ''' One output per id, registered without the id text.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      If (m_doc Is Nothing) Then Return
      If (m_out Is Nothing) Then Return

      For Each id As Guid In m_out
        pManager.Register_StringParam("out", "out", "output")
      Next

    End Sub

    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Fixed id for the component type, which stays the same for every instance.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{865C8275-D9DB-4b9a-92D4-883EF3B00B4A}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Custom_24x24_Cluster
      End Get
    End Property

    ''' <summary>
    ''' Ids that cannot be found in doc are skipped. A duplicate id in objs makes SortedList.Add
    ''' throw ArgumentException. Attribute ids already collected are skipped, so a shared attribute
    ''' appears once. m_doc ends up as a new, empty document, and neither m_in nor m_out is filled
    ''' here.
    ''' </summary>
    Private Sub HarvestObjectsFromDocument(ByVal doc As GH_Document, ByVal objs As Generic.List(Of Guid))
      Dim found_objects As New SortedList(Of Guid, IGH_DocumentObject)
      Dim found_atts As New SortedList(Of Guid, IGH_DocumentObject)

      '--- Do some book keeping
      For i As Integer = 0 To objs.Count - 1 Step 1
        Dim obj As IGH_DocumentObject = doc.FindObject(objs(i), True)
        If (obj Is Nothing) Then Continue For
        found_objects.Add(objs(i), obj)

        '--- Prepare Attributes Cache
        Dim temp_atts As New List(Of Kernel.IGH_Attributes)
        obj.Attributes.AppendToAttributeTree(temp_atts)

        For Each att As Kernel.IGH_Attributes In temp_atts
          If (found_atts.ContainsKey(att.InstanceGuid)) Then
            Continue For
          End If
          found_atts.Add(att.InstanceGuid, att.Owner)
        Next
      Next

      m_doc = New GH_Document()
      For Each stuff As KeyValuePair(Of Guid, IGH_DocumentObject) In found_objects
      Next
    End Sub

    ''' <summary>
    ''' Rejects null arguments before changing anything. It then resets the inner document, both
    ''' GUID lists and all parameters, and raises OnParametersChanged so listeners see the cleared
    ''' parameter set.
    ''' </summary>
    Public Function SetLocalDocument(ByVal doc As GH_Document, ByVal doc_container As GH_Document) As Boolean
      If (doc Is Nothing) Then Throw New ArgumentNullException("doc")
      If (doc_container Is Nothing) Then Throw New ArgumentNullException("doc_container")

      m_doc = doc
      m_in.Clear()
      m_out.Clear()
      Me.Params.Clear()

      Dim local_ids As SortedList(Of Guid, Integer) = doc_container.GetAllInstanceIDs(False)
      Dim remote_ids As SortedList(Of Guid, Integer) = doc.GetAllInstanceIDs(False)

      Me.Params.OnParametersChanged()

    End Function

    ''' <summary>
    ''' The inner document chunk is written only when m_doc exists. Both counts are always written,
    ''' even when zero. Each GUID is stored under its index, so Read must use the same keys and
    ''' indices.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

      If (m_doc IsNot Nothing) Then
        Dim IO_doc As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("InternalDocument")
        m_doc.Write(IO_doc)
      End If

      writer.SetInt32("ClusterInputCount", m_in.Count)
      writer.SetInt32("ClusterOutputCount", m_out.Count)

      For i As Integer = 0 To m_in.Count - 1 Step 1
        writer.SetGuid("ClusterInput", i, m_in(i))
      Next i
      For i As Integer = 0 To m_out.Count - 1 Step 1
        writer.SetGuid("ClusterOutput", i, m_out(i))
      Next i

      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Clears all cluster state first, so nothing from an earlier document survives a missing or
    ''' partial read.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_doc = Nothing
      m_in.Clear()
      m_out.Clear()

      Dim IO_doc As GH_IO.Serialization.GH_IReader = reader.FindChunk("InternalDocument")
      If (IO_doc IsNot Nothing) Then
        m_doc = New GH_Document
        ' If the inner document fails to read, an error message is added and m_doc becomes
        ' Nothing. The GUID lists are still read, and the base result is returned.
        If (m_doc.Read(IO_doc) = False) Then
          reader.AddMessage("Cluster deserialization failed", GH_IO.Serialization.GH_Message_Type.error)
          m_doc = Nothing
        End If

        ' Counts and GUIDs are read only when the chunk exists, so a cluster saved without an
        ' inner document loads with empty lists.
        Dim in_params As Integer = reader.GetInt32("ClusterInputCount")
        Dim out_params As Integer = reader.GetInt32("ClusterOutputCount")

        For i As Integer = 0 To in_params - 1 Step 1
          m_in.Add(reader.GetGuid("ClusterInput", i))
        Next
        For i As Integer = 0 To out_params - 1 Step 1
          m_out.Add(reader.GetGuid("ClusterOutput", i))
        Next
      End If

      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Gap logic is disabled and only iteration 0 does any work, because whole data trees are
    ''' copied in one pass. Count mismatches stop the solve with an error before any data moves.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      If (DA.Iteration > 0) Then Return
      If (m_doc Is Nothing) Then Return

      If (Me.Params.Input.Count <> m_in.Count) Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input parameter list does not match reference list")
        Return
      End If
      If (Me.Params.Output.Count <> m_out.Count) Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Output parameter list does not match reference list")
        Return
      End If

      '--- Pump Data In
      For i As Integer = 0 To Me.Params.Input.Count - 1 Step 1
        Dim remote_param As IGH_Param = m_doc.FindParameter(m_in(i))
        If (remote_param Is Nothing) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Remote input parameter could not be found")
          Continue For
        End If

        Dim local_param As IGH_Param = Me.Params.Input(i)

        If (local_param Is Nothing) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Local input parameter could not be found")
          Continue For
        End If

        ' Clearing comes before the empty check, so an empty local input also empties the inner
        ' parameter instead of leaving data from the previous solve.
        remote_param.ClearData()
        If (Not (local_param.VolatileData.IsEmpty)) Then
          If (remote_param.AddVolatileDataTree(local_param.VolatileData) = False) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Volatile data merge failed")
          End If
        End If
      Next

      '--- Solve Remote Doc
      m_doc.NewSolution(False)

      ' Pairs each output index with its inner parameter and reports inner or local parameters
      ' that cannot be found.
      For i As Integer = 0 To Me.Params.Output.Count - 1 Step 1
        Dim remote_param As IGH_Param = m_doc.FindParameter(m_out(i))
        If (remote_param Is Nothing) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Remote output parameter could not be found")
          Continue For
        End If

        Dim local_param As IGH_Param = Me.Params.Output(i)

        If (local_param Is Nothing) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Local output parameter could not be found")
          Continue For
        End If
      Next

    End Sub

  End Class

End Namespace
