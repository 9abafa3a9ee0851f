' Defines a persistent parameter for Rhino lights, wrapping Light objects in GH_Light goo. Values
' arrive by casting a Light or by picks through GH_LightGetter for one or several lights. An empty
' menu override leaves out the base collection-management menu items. The preview draws wires in
' wireframe and shaded modes, with visibility held in _hidden. Baking passes all stored data to a
' GH_BakeUtility bound to the owning document and appends the reported ids.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter that holds Light geometry.
  ''' </summary>
  Public Class Param_Light
    Inherits GH_PersistentGeometryParam(Of GH_Light)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Param_Light class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Light", "Light", "Contains a collection of lights", "Params", "Geometry"))
      ' The preview starts visible, and Hidden reads and writes this field.
      _hidden = False
    End Sub


#Region "Boilerplate component based methods"
    Protected Overrides Function InstantiateT() As GH_Light
      Return New GH_Light()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Light
      ' Only a Light is wrapped. Any other input yields Nothing.
      If TypeOf data Is Light Then
        Return New GH_Light(DirectCast(data, Light))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Light) As GH_GetterResult
      value = GH_LightGetter.GetLight()
      ' A Nothing result from the getter means cancel, and any light means success.
      Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Light)) As GH_GetterResult
      values = GH_LightGetter.GetLights()
      ' A Nothing list and an empty list both mean cancel, so success carries at least one light.
      Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function
#End Region

    ''' <summary>
    ''' The body never calls MyBase, so nothing from the base menu logic is appended.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      ' Prevent Manage Lights Collection
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The Guid literal fixes the parameter type's identity and must stay unchanged.
        Return New Guid("{20c109e7-c39d-46df-a29e-f0a8c661e6e5}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The Or merges the septenary placement with the dropdown flag.
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Light_24x24
      End Get
    End Property


    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim helper = New GUI.HTML.GH_HtmlFormatter(Me) With
        {
        .Title = "Light parameter",
        .Description = "Represents a collection of Lights.",
        .ContactURI = "https://forum.example/"
        }

      Return helper.HtmlFormat()
    End Function

#Region "Light Preview"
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
      ' empty, so no meshes are drawn.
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
        ' Returns True as soon as one item is stored.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing as the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is tied to the Grasshopper document returned by OnPingDocument.
      Dim baker As New GH_BakeUtility(OnPingDocument())
      baker.BakeObjects(m_data, att, doc)
      ' The reported ids are appended, so obj_ids keeps its earlier entries.
      obj_ids.AddRange(baker.BakedIds)
    End Sub

  End Class
End Namespace
