' Provides the plane parameter together with its floating attributes. PreferredCast builds a plane
' from a transform the data converts to, and leaves other data to the normal conversion. Prompting
' asks Rhino for a plane only when the attributes are missing or report no gumballs.
' PrepareForPrompt and RecoverFromPrompt hide and then show the gumballs, expire the top-level
' layout and request a new solution. Gumballs are also hidden on removal from the document, on
' close, load or unload, and whenever Locked is set; Param_PlaneAttributes reports a GumballCount
' of 0 and its hide and show methods have empty bodies.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Param_Plane, deals with description of Planes.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{BC3E379E-7206-4e7b-B63A-FF61F4B38A3E}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{3CD2949B-4EA8-4ffb-A70C-5C380F9F46EA}")>
  Public Class Param_Plane
    Inherits GH_PersistentParam(Of GH_Plane)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IRcpAwareObject

#Region "Name and Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Plane", "Pln", "Contains a collection of planes", "Params", "Geometry"))
    End Sub

#End Region

#Region "Description"

    Public Overrides Sub CreateAttributes()
      ' The gumball steps below all go through this attributes type; if the attributes are of any
      ' other type, the TryCast calls give Nothing and those steps are skipped.
      m_attributes = New Param_PlaneAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As GH_Plane
      Return New GH_Plane()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Plane
      If data Is Nothing Then Return Nothing
      ' An incoming GH_Plane is not handled here and gives Nothing.
      If TypeOf data Is GH_Plane Then Return Nothing

      ' A 90 degree rotation about Z, for example, maps X to Y and Y to minus X, so the result is
      ' a plane at the origin whose X axis is world Y.
      Dim xf As GH_Transform = Nothing
      ' The origin and the X, Y and Z axes are transformed. A vector ignores translation, so moving by
      ' (1,2,3) gives a plane at (1,2,3) with normal Z. A turn about the normal is kept through the
      ' transformed X and Y axes.
      If GH_Convert.ToGoo(Of GH_Transform)(data, xf, GH_Conversion.Both) Then
        Dim p As Point3d = Point3d.Origin
        Dim v As Vector3d = Vector3d.ZAxis
        Dim x As Vector3d = Vector3d.XAxis
        Dim y As Vector3d = Vector3d.YAxis
        p.Transform(xf.Value)
        v.Transform(xf.Value)
        x.Transform(xf.Value)
        y.Transform(xf.Value)
        Return New GH_Plane(New Plane(p, x, y))
      End If

      ' Other non-null data that is not a transform is left to the normal conversion.
      Return Nothing
    End Function

    ''' <summary>
    ''' Adds five pairs after the base entries, each mapping a fixed Guid to the component Guid that
    ''' Instances.ComponentGuid returns for another fixed id.
    ''' </summary>
    Public Overrides Sub RegisterRemoteIDs(id_list As GH_GuidTable)
      MyBase.RegisterRemoteIDs(id_list)

      id_list.Add(New Guid("a876bc96-a192-4f03-89c6-7511f65107c0"), Instances.ComponentGuid("e558b245-71c4-4c8b-88f1-0b799266d5ed"))
      id_list.Add(New Guid("898f3dcc-2cb3-41ba-b6ea-e85f9fdead42"), Instances.ComponentGuid("e0717ed5-a220-45f9-bd34-69f389ebdb42"))

      id_list.Add(New Guid("22f14345-b5ec-4922-80cf-a4ebdc18bb42"), Instances.ComponentGuid("8bada5d7-85f0-4797-abbf-473e35b83cd0"))
      id_list.Add(New Guid("1b7cbfbd-9033-4720-a6f9-6467abac5e64"), Instances.ComponentGuid("59b39e16-91d2-48b7-9f5c-01025080b02e"))
      id_list.Add(New Guid("dc28242c-88de-4e93-8cb3-f54ad3011178"), Instances.ComponentGuid("d14c52cb-08e5-4899-8cd4-f2be38c47748"))

    End Sub

    ''' <summary>
    ''' Runs before a prompt. It hides the gumballs, expires the top-level layout, and asks the
    ''' owning document for a new solution with False passed to NewSolution. OnPingDocument is
    ''' called twice, once for the check and once for the call.
    ''' </summary>
    Protected Overrides Sub PrepareForPrompt()
      MyBase.PrepareForPrompt()

      ' Hide all gumball control points
      Dim att As Param_PlaneAttributes = TryCast(Attributes, Param_PlaneAttributes)
      If att IsNot Nothing Then
        att.HideAllGumballs()
        If att.GetTopLevel IsNot Nothing Then att.GetTopLevel.ExpireLayout()
        If OnPingDocument() IsNot Nothing Then OnPingDocument().NewSolution(False)
      End If
    End Sub

    ''' <summary>
    ''' Mirrors PrepareForPrompt after the prompt ends: the gumballs are shown again, and the same
    ''' layout expiry and solution request follow.
    ''' </summary>
    Protected Overrides Sub RecoverFromPrompt()
      MyBase.RecoverFromPrompt()

      ' Show all gumball control points
      Dim att As Param_PlaneAttributes = TryCast(Attributes, Param_PlaneAttributes)
      If att IsNot Nothing Then
        att.ShowAllGumballs()
        If att.GetTopLevel IsNot Nothing Then att.GetTopLevel.ExpireLayout()
        If OnPingDocument() IsNot Nothing Then OnPingDocument().NewSolution(False)
      End If
    End Sub

    ''' <summary>
    ''' Pops up an input dialog that requests a single plane for the current parameter.
    ''' </summary>
    ''' <returns>Success.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As GH_GetterResult

      Dim att As Param_PlaneAttributes = TryCast(Attributes, Param_PlaneAttributes)
      ' Rhino's plane picker runs when the attributes are missing or report zero gumballs;
      ' otherwise success is returned and value is left untouched.
      If att Is Nothing OrElse att.GumballCount = 0 Then

        Dim pln As Plane = Nothing
        Dim rc As Rhino.Commands.Result = RhinoGet.GetPlane(pln)
        If rc <> Rhino.Commands.Result.Success Then Return GH_GetterResult.cancel

        ' The picked plane goes through RelativeTo before it is wrapped and stored.
        RelativeTo(pln)

        value = New GH_Plane(pln)

        ClearRuntimeMessages()
        value.ClearCaches()

        Return GH_GetterResult.success

      End If

      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Runs a multiple plane selection dialog that requests planes for the current parameter.
    ''' </summary>
    ''' <returns>Success.</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Plane)) As GH_GetterResult

      Dim att As Param_PlaneAttributes = TryCast(Attributes, Param_PlaneAttributes)
      ' Uses the same gumball test as the singular prompt; with gumballs present, success is
      ' returned and nothing is added.
      If att Is Nothing OrElse att.GumballCount = 0 Then

        Dim pln As Plane = Nothing
        Dim rc As Rhino.Commands.Result = RhinoGet.GetPlane(pln)
        If rc <> Rhino.Commands.Result.Success Then Return GH_GetterResult.cancel

        RelativeTo(pln)

        ' The picked plane is appended without clearing values first, so items already in the
        ' caller's list stay ahead of it.
        values.Add(New GH_Plane(pln))

        ClearRuntimeMessages()

        Return GH_GetterResult.success

      End If

      Return GH_GetterResult.success
    End Function


    Public Overrides Sub RemovedFromDocument(document As GH_Document)
      ' Gumballs are hidden before the base removal runs.
      Dim parameters As Param_PlaneAttributes = DirectCast(Attributes, Param_PlaneAttributes)
      If parameters IsNot Nothing Then parameters.HideAllGumballs()

      MyBase.RemovedFromDocument(document)
    End Sub

    Public Overrides Sub DocumentContextChanged(document As GH_Document, context As GH_DocumentContext)
      MyBase.DocumentContextChanged(document, context)
      ' Only Close, Loaded and Unloaded hide gumballs; other contexts get just the base call.
      Select Case context
        Case GH_DocumentContext.Close, GH_DocumentContext.Loaded, GH_DocumentContext.Unloaded
          Dim parameters As Param_PlaneAttributes = DirectCast(Attributes, Param_PlaneAttributes)
          If parameters IsNot Nothing Then parameters.HideAllGumballs()
      End Select
    End Sub

#End Region

#Region "Input and Output"


    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_plane
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return My.Resources.GH_HtmlHelp_Param_Plane
    End Function

#End Region

#Region "Preview"


    Public Overloads Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public Overrides Property Locked As Boolean
      Get
        Return MyBase.Locked
      End Get
      Set(value As Boolean)
        ' The base lock state is set first, then gumballs are hidden, whether the parameter was
        ' locked or unlocked.
        MyBase.Locked = value
        Dim att As Param_PlaneAttributes = DirectCast(Me.Attributes, Param_PlaneAttributes)
        If att IsNot Nothing Then att.HideAllGumballs()
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Both draw methods are empty, so this class draws no viewport preview of its own.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportWires
    End Sub
#End Region

#Region "Bake"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Both bake overloads forward to Preview_DoBake, the second also passing the caller's
    ''' ObjectAttributes.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      Preview_DoBake(doc, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Preview_DoBake(doc, att, obj_ids)
    End Sub

    ''' <summary>
    ''' The published item wraps this parameter's instance id, nickname, current data and relevance.
    ''' </summary>
    Public Function PublishRcpItem() As GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Dim item = New Grasshopper.GUI.RemotePanel.Items.RcpGhObject(InstanceGuid, NickName, m_data, Relevance)
      Return item
    End Function

#End Region

#Region "General"


    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{3e8340ad-414e-43c9-af8d-9c51e35d17a7}")
      End Get
    End Property

#Region "Serialization"
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rs As Boolean = MyBase.Read(reader)
      Return rs
    End Function
#End Region

#End Region

    ''' <summary>
    ''' An invalid box gives Nothing; otherwise the result, success or failure, is whatever
    ''' PlaneSurface.CreateThroughBox returns for the plane and box.
    ''' </summary>
    Public Shared Function PlaneThroughBox(P As Plane, B As BoundingBox) As PlaneSurface
      If B.IsValid = False Then
        Return Nothing
      End If

      Return PlaneSurface.CreateThroughBox(P, B)
    End Function
  End Class

  ''' <summary>
  ''' Floating attributes that carry the gumball members the plane parameter calls. GumballCount is
  ''' fixed at 0, and HideAllGumballs and ShowAllGumballs do nothing.
  ''' </summary>
  Friend Class Param_PlaneAttributes
    Inherits GH_FloatingParamAttributes

    Public Sub New(owner As IGH_Param)
      MyBase.New(owner)
    End Sub

    ''' <summary>
    ''' Each mouse override only forwards the event to Rhino.UI.MouseCallback's own handling.
    ''' </summary>
    Private Class MouseHandler
      Inherits Rhino.UI.MouseCallback

      Protected Overrides Sub OnMouseDown(e As Rhino.UI.MouseCallbackEventArgs)
        MyBase.OnMouseDown(e)
      End Sub

      Protected Overrides Sub OnMouseMove(e As Rhino.UI.MouseCallbackEventArgs)
        MyBase.OnMouseMove(e)
      End Sub

      Protected Overrides Sub OnMouseUp(e As Rhino.UI.MouseCallbackEventArgs)
        MyBase.OnMouseUp(e)
      End Sub

    End Class

    ''' <summary>
    ''' Selection is passed straight through to the base attributes.
    ''' </summary>
    Public Overrides Property Selected As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(value As Boolean)
        MyBase.Selected = value
      End Set
    End Property

    Public ReadOnly Property GumballCount As Integer
      Get
        Return 0
      End Get
    End Property
    Public Sub HideAllGumballs()
    End Sub
    Public Sub ShowAllGumballs()
    End Sub
  End Class
End Namespace
