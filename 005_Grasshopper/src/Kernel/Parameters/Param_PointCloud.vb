' Holds point cloud values for the node graph: stored data can be set by picking point clouds in
' Rhino, and collected data can be previewed and baked. Gumball visibility on the attribute object
' follows the parameter's state. Gumballs are hidden before a prompt and shown again after it when
' the parameter is selected. They are also hidden on removal, on closing, unloading or sticky
' context changes, and whenever the parameter is locked or hidden. After a file read they are
' hidden and then shown again only if the parameter is selected and gumball preview is enabled
' globally.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.UI.Gumball

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_PointCloud
    Inherits GH_PersistentGeometryParam(Of GH_PointCloud)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    Public Sub New()
      ' Registers the parameter under the "Params" category and the "Geometry" subcategory, with
      ' "PCloud" as its nickname.
      MyBase.New(New GH_InstanceDescription("Point Cloud", "PCloud", "Contains a collection of point clouds", "Params", "Geometry"))
    End Sub

    Public Overrides Sub CreateAttributes()
      ' Every gumball call in this class reaches the attributes through TryCast, so any other
      ' attribute type here would make those calls do nothing.
      m_attributes = New Param_PointCloudAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As GH_PointCloud
      Return New GH_PointCloud()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_PointCloud
      ' Only a raw RhinoCommon PointCloud is wrapped directly; any other input makes this method
      ' return Nothing.
      If TypeOf data Is PointCloud Then Return New GH_PointCloud(CType(data, PointCloud))
      Return Nothing
    End Function

    Protected Overrides Sub PrepareForPrompt()
      MyBase.PrepareForPrompt()
      ' Gumballs are touched only for a selected parameter, after the base preparation has run;
      ' RecoverFromPrompt mirrors this by showing them before the base recovery.
      If Attributes.Selected Then
        TryCast(Attributes, Param_PointCloudAttributes)?.HideAllGumballs()
      End If
    End Sub

    Protected Overrides Sub RecoverFromPrompt()
      If Attributes.Selected Then
        TryCast(Attributes, Param_PointCloudAttributes)?.ShowAllGumballs()
      End If

      MyBase.RecoverFromPrompt()
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_PointCloud) As GH_GetterResult
      ' The getter returns Nothing when the user aborts, and that becomes a cancel result.
      value = Getters.GH_PointCloudGetter.GetPointCloud()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_PointCloud)) As GH_GetterResult
      values = Getters.GH_PointCloudGetter.GetPointClouds()
      ' A Nothing list and an empty list are both treated as a cancelled prompt.
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    Private Sub HideGumballs()
      ' Redraws the active Rhino views only when at least one gumball existed; the
      ' null-conditional calls cover the case of no active document.
      Dim att As Param_PointCloudAttributes = TryCast(m_attributes, Param_PointCloudAttributes)
      If att IsNot Nothing AndAlso att.GumballCount <> 0 Then
        att.HideAllGumballs()
        Instances.ActiveRhinoDoc?.Views?.Redraw()
      End If
    End Sub

    Public Overrides Sub RemovedFromDocument(document As GH_Document)
      HideGumballs()
      MyBase.RemovedFromDocument(document)
    End Sub

    Public Overrides Sub DocumentContextChanged(document As GH_Document, context As GH_DocumentContext)
      Select Case context
        ' Only these three contexts hide the gumballs; the base handler runs for every context.
        Case GH_DocumentContext.Close, GH_DocumentContext.Unloaded, GH_DocumentContext.Sticky
          HideGumballs()
      End Select
      MyBase.DocumentContextChanged(document, context)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{850B6368-FF26-48CE-9773-AC554FFBAEEF}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Two exposure flags are combined with a bitwise Or.
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_PointCloud_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Point Cloud parameter",
        .Description = "Represents a collection of <a/ href=""https://en.wikipedia.org/wiki/Point_cloud"" target=""_blank"">Point Cloud geometry</a>. Point Clouds in Rhino consist in a set of three-dimension points." &
                      "Point Clouds can optionally contain colours, normals and a values per point.",
        .ContactURI = "https://forum.example/"
      }
      html.AddRemark("Point Cloud data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. " &
                     "If you reference an existing Point Cloud, this Grasshopper Network becomes dependent to your current Rhino model.",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Point Cloud are drawn like other objects, unless they have Color data set.",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Point Cloud geometry can instantiate itself from other Point Clouds and from many other geometry types.",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The base read runs first so the stored data is loaded; any gumballs built for the old data
      ' are then discarded.
      Dim rc As Boolean = MyBase.Read(reader)
      HideGumballs()
      If m_attributes IsNot Nothing Then
        Dim patt As Param_PointCloudAttributes = TryCast(m_attributes, Param_PointCloudAttributes)
        ' Gumballs come back after a load only when the parameter is selected and the global
        ' gumball preview setting is on.
        If patt IsNot Nothing AndAlso patt.Selected AndAlso CentralSettings.PreviewGumballs Then
          patt.ShowAllGumballs()
        End If
      End If
      Return rc
    End Function

    ''' <summary>
    ''' Backing field for the preview visibility flag, separate from the base class's own state.
    ''' </summary>
    Private _Hidden As Boolean = False

    Public Overloads Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _Hidden
      End Get

      Set(value As Boolean)
        ' Hiding removes the gumballs; setting the flag back to False does not call
        ' ShowAllGumballs.
        If value Then
          HideGumballs()
        End If
        _Hidden = value
      End Set
    End Property

    Public Overrides Property Locked As Boolean
      Get
        Return MyBase.Locked
      End Get

      Set(value As Boolean)
        ' Gumballs are hidden on every lock request, even when the parameter is already locked;
        ' the base property is written only on a real change.
        If value Then
          HideGumballs()
        End If

        If MyBase.Locked = value Then
          Exit Property
        End If

        MyBase.Locked = value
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

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered as soon as the collected data tree holds anything.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The short overload bakes with Nothing as the object attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The bake utility receives the owning document and writes the collected data into the Rhino
      ' document. The new object ids are appended to the caller's list, which is not cleared
      ' first.
      Dim bu As New GH_BakeUtility(OnPingDocument())
      bu.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bu.BakedIds)
    End Sub
  End Class

End Namespace
