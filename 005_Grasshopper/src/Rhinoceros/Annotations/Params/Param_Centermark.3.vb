' Defines the Grasshopper parameter that holds centermark annotations, wrapping Rhino Centermark
' geometry in GH_Centermark goo. Values arrive by casting Rhino objects, through the getters in
' the prompt methods, or from saved data read by the base class. The stored items feed the
' viewport preview, which draws them as wires only. They also feed baking, which hands each item
' to GH_Centermark.BakeGeometry and collects the reported object ids.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_Centermark
    Inherits GH_PersistentGeometryParam(Of GH_Centermark)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Centermark", "Centermark", "Contains a collection of centermarks", "Rhino", "Annotations"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Centermark
      Return New GH_Centermark
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Centermark
      ' A bare Rhino Centermark is wrapped in new goo; any other type, existing goo included,
      ' yields Nothing from this path.
      If TypeOf data Is Centermark Then Return New GH_Centermark(DirectCast(data, Centermark))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Centermark) As GH_GetterResult
      value = Getters.GH_CentermarkGetter.GetCentermark()
      If value Is Nothing Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Centermark)) As GH_GetterResult
      values = Getters.GH_CentermarkGetter.GetCentermarks()
      ' Both a Nothing list and an empty one are reported as cancel rather than as a successful
      ' empty pick.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{71dfdc22-9723-4c6a-a541-a7b25c66b1a2}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Centermark_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help = New GUI.HTML.GH_HtmlFormatter(Me) With {
          .Title = "Centermark parameter",
          .Description = "Represents a collection of centermarks.",
          .ContactURI = "https://forum.example/"}

      Return help.HtmlFormat()
    End Function

    ''' <summary>
    ''' Adds nothing to the base reader; persistent centermarks are restored entirely by the base
    ''' class.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Backing field for Hidden; it starts False, so a new parameter previews its data.
    ''' </summary>
    Private _hidden As Boolean = False
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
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
    ''' Left empty, so centermarks contribute nothing to the mesh pass and appear only through
    ''' DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wires are drawn in Wireframe and Shaded modes; any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered whenever the data structure is not empty; Nothing items inside it are
        ' skipped during the bake.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Walks every stored item, skips Nothing entries, bakes each centermark with the given
    ''' attributes and appends the id it reports. The goo's BakeGeometry result is not tested, so
    ''' obj_ids gains one entry per non-null item.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If m_data IsNot Nothing Then
        Dim count As Integer = 0
        For Each goo As Object In m_data
          If goo Is Nothing Then Continue For

          ' DirectCast throws if an item is not GH_Centermark, so the data must contain only this
          ' goo type.
          Dim centerMarkGoo As GH_Centermark = DirectCast(goo, GH_Centermark)

          Dim bakedId As Guid = Guid.Empty
          If centerMarkGoo IsNot Nothing Then
            centerMarkGoo.BakeGeometry(doc, att, bakedId)
            obj_ids.Add(bakedId)
            count += 1
          End If
        Next
      End If
    End Sub
  End Class
End Namespace
