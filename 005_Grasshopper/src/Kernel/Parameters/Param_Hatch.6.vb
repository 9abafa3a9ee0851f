' Defines a persistent parameter that holds hatch geometry as GH_Hatch goo. Rhino Hatch objects
' are wrapped on cast, and interactive picks come from GH_HatchGetter for a single hatch or for
' several. The preview draws outlines only, in wireframe and shaded modes, and visibility is kept
' in the _hidden field. Baking hands all stored data at once to a GH_BakeUtility bound to the
' owning document, which OnPingDocument finds, and then copies back the ids it reports.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter that holds Hatch geometry.
  ''' </summary>
  Public Class Param_Hatch
    Inherits GH_PersistentGeometryParam(Of GH_Hatch)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Param_Hatch class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Hatch", "Hatch", "Contains a collection of hatches", "Params", "Geometry"))
      ' The preview starts shown, and Hidden reads and writes this field.
      _hidden = False
    End Sub

#Region "Boilerplate component based methods"
    Protected Overrides Function InstantiateT() As GH_Hatch
      Return New GH_Hatch()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Hatch
      ' Only a Hatch is wrapped. Every other type returns Nothing.
      If TypeOf data Is Hatch Then
        Return New GH_Hatch(DirectCast(data, Hatch))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Hatch) As GH_GetterResult
      value = GH_HatchGetter.GetHatch()
      ' A Nothing result from the getter maps to cancel, and any hatch maps to success.
      Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Hatch)) As GH_GetterResult
      values = GH_HatchGetter.GetHatches()
      ' A Nothing list and an empty list both mean cancel, so success implies at least one hatch.
      Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The Guid is built from a fixed literal on each call. It identifies the parameter type
        ' and must stay unchanged.
        Return New Guid("{a4bfb03e-700d-4517-8c6b-1e88b466a781}")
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
        Return My.Resources.Res_ObjectIcons.Param_Hatch_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim helper = New GUI.HTML.GH_HtmlFormatter(Me) With
        {
        .Title = "Hatch parameter",
        .Description = "Represents a collection of hatches.",
        .ContactURI = "https://forum.example/"
        }

      Return helper.HtmlFormat()
    End Function

#Region "Hatch Preview"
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
      ' Wireframe and Shaded both go to Preview_DrawWires, and other modes draw nothing. The empty
      ' DrawViewportMeshes means no fills are drawn.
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
        ' Returns True as soon as any item is stored.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing as the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is tied to the Grasshopper document that owns this parameter, as returned by
      ' OnPingDocument.
      Dim baker As New GH_BakeUtility(OnPingDocument())
      baker.BakeObjects(m_data, att, doc)
      ' BakedIds is appended to obj_ids, so ids already in the list are kept.
      obj_ids.AddRange(baker.BakedIds)
    End Sub

  End Class
End Namespace
