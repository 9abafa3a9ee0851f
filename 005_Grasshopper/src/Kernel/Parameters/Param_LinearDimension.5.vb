' Defines a persistent parameter for linear dimensions, wrapping Rhino LinearDimension objects in
' GH_LinearDimension goo. Input comes from a cast of a LinearDimension or from
' GH_LinearDimensionGetter prompts for one or several dimensions. The preview draws wires only, in
' wireframe and shaded modes, and visibility is held in _hidden. Baking hands the full data set to
' a GH_BakeUtility bound to the owning document and appends the ids it reports.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter that holds LinearDimension geometry.
  ''' </summary>
  Public Class Param_LinearDimension
    Inherits GH_PersistentGeometryParam(Of GH_LinearDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Param_LinearDimension class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Linear Dimension", "Linear Dimension", "Contains a collection of linear dimensions", "Params", "Geometry"))
      ' The preview starts visible, and Hidden reads and writes this same field.
      _hidden = False
    End Sub

#Region "Boilerplate component based methods"
    Protected Overrides Function InstantiateT() As GH_LinearDimension
      Return New GH_LinearDimension()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_LinearDimension
      ' Only a LinearDimension is wrapped. Any other object yields Nothing.
      If TypeOf data Is LinearDimension Then
        Return New GH_LinearDimension(DirectCast(data, LinearDimension))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_LinearDimension) As GH_GetterResult
      value = GH_LinearDimensionGetter.GetLinearDimension()
      ' A Nothing pick maps to cancel, and any dimension maps to success.
      Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_LinearDimension)) As GH_GetterResult
      values = GH_LinearDimensionGetter.GetLinearDimensions()
      ' A Nothing list and an empty list are both cancel, so success implies at least one
      ' dimension.
      Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The Guid is parsed from a fixed literal and identifies the parameter type, so it must
        ' not change.
        Return New Guid("{ba477838-8571-4bfe-8e3c-cd71bd946d7d}")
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
        ' Uses the shared Param_Dimension icon resource.
        Return My.Resources.Res_ObjectIcons.Param_Dimension_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim helper = New GUI.HTML.GH_HtmlFormatter(Me) With
        {
        .Title = "Linear dimension parameter",
        .Description = "Represents a collection of linear dimensions.",
        .ContactURI = "https://forum.example/"
        }

      Return helper.HtmlFormat()
    End Function

#Region "LinearDimension Preview"
    Public Property Hidden() As Boolean
      Get
        Return _hidden
      End Get
      Set(ByVal Value As Boolean)
        _hidden = Value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and Shaded both draw wires, and other modes draw nothing. DrawViewportMeshes is
      ' empty, so no fills are drawn.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub

#End Region

    Public ReadOnly Property IsBakeCapable As Boolean
      Get
        ' Baking is offered once at least one item is stored.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing as the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' OnPingDocument supplies the owning Grasshopper document to which the utility is bound.
      Dim baker As New GH_BakeUtility(OnPingDocument())
      baker.BakeObjects(m_data, att, doc)
      ' BakedIds is appended after any ids already in obj_ids.
      obj_ids.AddRange(baker.BakedIds)
    End Sub
  End Class
End Namespace
