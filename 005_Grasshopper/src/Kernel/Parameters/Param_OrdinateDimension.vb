' Defines a persistent parameter for ordinate dimensions, wrapping Rhino OrdinateDimension objects
' in GH_OrdinateDimension goo. Values arrive by casting an OrdinateDimension or through
' GH_OrdinateDimensionGetter prompts for one or several dimensions. The preview draws wires only,
' in wireframe and shaded modes, and a private _hidden field backs the Hidden property. Baking
' gives all stored data to a GH_BakeUtility tied to the owning document and appends the ids it
' reports.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter that holds OrdinateDimension geometry.
  ''' </summary>
  Public Class Param_OrdinateDimension
    Inherits GH_PersistentGeometryParam(Of GH_OrdinateDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Param_OrdinateDimension class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Ordinate Dimension", "Ordinate Dimension", "Contains a collection of ordinate dimensions", "Params", "Geometry"))
      ' The preview starts visible, and Hidden reads and writes this field.
      _hidden = False
    End Sub
#Region "Boilerplate component based methods"
    Protected Overrides Function InstantiateT() As GH_OrdinateDimension
      Return New GH_OrdinateDimension()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_OrdinateDimension
      ' Only an OrdinateDimension is wrapped. Any other object yields Nothing.
      If TypeOf data Is OrdinateDimension Then
        Return New GH_OrdinateDimension(DirectCast(data, OrdinateDimension))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_OrdinateDimension) As GH_GetterResult
      value = GH_OrdinateDimensionGetter.GetOrdinateDimension()
      ' A Nothing result from the getter maps to cancel, and any dimension maps to success.
      Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_OrdinateDimension)) As GH_GetterResult
      values = GH_OrdinateDimensionGetter.GetOrdinateDimensions()
      ' A Nothing list and an empty list both mean cancel, so success carries at least one
      ' dimension.
      Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function
    ''' <summary>
    ''' Left empty so the base class adds no collection-management item to this parameter's menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The Guid literal fixes the type identity of the parameter and must stay unchanged.
        Return New Guid("{b23c41cf-6b36-46f1-9843-bcc0d9d69301}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The Or merges the quarternary placement with the dropdown flag.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        ' Uses the OrdinateDimensionSettings icon resource.
        Return My.Resources.Res_ObjectIcons.Param_OrdinateDimensionSettings_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim helper = New GUI.HTML.GH_HtmlFormatter(Me) With
        {
        .Title = "Ordinate dimension parameter",
        .Description = "Represents a collection of ordinate dimensions.",
        .ContactURI = "https://forum.example/"
        }

      Return helper.HtmlFormat()
    End Function

#Region "OrdinateDimension Preview"
    ''' <summary>
    ''' A Boolean field defaults to False, and the constructor sets False again, so the preview
    ''' starts visible.
    ''' </summary>
    Private _hidden As Boolean
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(ByVal Value As Boolean)
        _hidden = Value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and Shaded both draw wires, and other modes draw nothing. DrawViewportMeshes is
      ' empty, so no meshes appear.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub

#End Region

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered once at least one item is stored.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing as the attributes to the full overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' OnPingDocument supplies the owning Grasshopper document to which the utility is bound.
      Dim baker As New GH_BakeUtility(OnPingDocument())
      baker.BakeObjects(m_data, att, doc)
      ' BakedIds is appended, so anything already in obj_ids is kept.
      obj_ids.AddRange(baker.BakedIds)
    End Sub
  End Class
End Namespace
