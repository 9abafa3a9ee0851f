' Defines a persistent parameter for block instances, wrapping Rhino InstanceReferenceGeometry in
' GH_InstanceReference goo. Data enters by casting that geometry type or by prompting through
' GH_InstanceReferenceGetter. In shaded mode the preview draws meshes when the display supports
' shading, and it draws wires in wireframe and shaded modes. Baking passes all stored data to a
' GH_BakeUtility bound to the owning document and appends the ids it reports.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter that holds InstanceReference geometry.
  ''' </summary>
  Public Class Param_InstanceReference
    Inherits GH_PersistentGeometryParam(Of GH_InstanceReference)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Param_InstanceReference class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Block Instance", "Block Instance", "Contains a collection of block instances", "Params", "Geometry"))
      ' The preview starts visible, and Hidden reads and writes the same field.
      _hidden = False
    End Sub


#Region "Boilerplate component based methods"
    Protected Overrides Function InstantiateT() As GH_InstanceReference
      Return New GH_InstanceReference()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_InstanceReference
      ' Only InstanceReferenceGeometry is wrapped. Any other input yields Nothing.
      If TypeOf data Is InstanceReferenceGeometry Then
        Return New GH_InstanceReference(DirectCast(data, InstanceReferenceGeometry))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_InstanceReference) As GH_GetterResult
      value = GH_InstanceReferenceGetter.GetInstanceReference()
      ' A Nothing pick becomes cancel, and any instance becomes success.
      Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_InstanceReference)) As GH_GetterResult
      values = GH_InstanceReferenceGetter.GetInstanceReferences()
      ' Both a Nothing list and an empty list mean cancel, so success carries at least one
      ' instance.
      Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The Guid is parsed from a constant literal and names the parameter type, so it must not
        ' change.
        Return New Guid("{6e669311-7c38-400b-94bd-cc3684c71204}")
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
        Return My.Resources.Res_ObjectIcons.Param_InstanceReference_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim helper = New GUI.HTML.GH_HtmlFormatter(Me) With
        {
        .Title = "Block instance parameter",
        .Description = "Represents a collection of block instances.",
        .ContactURI = "https://forum.example/"
        }

      Return helper.HtmlFormat()
    End Function

#Region "InstanceReference Preview"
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
      ' Both conditions must hold: the document previews in Shaded mode and the display supports
      ' shading. Otherwise only the wires from DrawViewportWires appear.
      If (args.Document.PreviewMode = GH_PreviewMode.Shaded AndAlso args.Display.SupportsShading) Then
        Preview_DrawMeshes(args)
      End If
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wires are drawn in both wireframe and shaded modes, so a shaded preview shows meshes plus
      ' outlines. Other modes draw nothing.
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
        ' Returns True once any item is stored.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing as the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is bound to the Grasshopper document that owns this parameter, as returned by
      ' OnPingDocument.
      Dim baker As New GH_BakeUtility(OnPingDocument())
      baker.BakeObjects(m_data, att, doc)
      ' Ids are appended, so earlier contents of obj_ids stay in place.
      obj_ids.AddRange(baker.BakedIds)
    End Sub
  End Class
End Namespace
