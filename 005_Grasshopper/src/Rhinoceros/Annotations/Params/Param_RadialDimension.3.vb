' Defines a hidden parameter that holds radial dimension annotations. It fills itself by picking
' dimensions in Rhino, previews them as wires and bakes them into a document. Conversion accepts
' only objects already wrapped as GH_RadialDimension, while results from the shared dimension
' getter are cast to RadialDimension and wrapped. Because baking checks each item's bake result,
' obj_ids can end up with fewer entries than the data holds. Preview and baking both read the
' parameter's volatile data.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_RadialDimension : Inherits GH_PersistentGeometryParam(Of GH_RadialDimension) : Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{9b1495a1-6c40-447a-b8fb-60b7ea71b47f}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_RadialDimension_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Radial Dimension", "Radial Dimension", "Contains a collection of radial dimensions", "Rhino", "Annotations"))
    End Sub

    ''' <summary>
    ''' Supplies the blank GH_RadialDimension the base persistent parameter uses when it needs a
    ''' new, empty item.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_RadialDimension
      Return New GH_RadialDimension
    End Function
    ''' <summary>
    ''' Accepts only an existing GH_RadialDimension, returned as the same instance; a raw Rhino
    ''' RadialDimension or any other object returns Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_RadialDimension
      If TypeOf data Is GH_RadialDimension Then Return DirectCast(data, GH_RadialDimension)
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_RadialDimension) As GH_GetterResult
      ' The getter returns Nothing on cancel; otherwise its Value is cast straight to
      ' RadialDimension, so the pick is expected to be a radial dimension.
      Dim picked = Getters.GH_DimensionGetter.GetDimension()
      If picked Is Nothing Then Return GH_GetterResult.cancel
      value = New GH_RadialDimension(DirectCast(picked.Value, RadialDimension))
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_RadialDimension)) As GH_GetterResult
      ' Every picked dimension is wrapped in pick order; an empty pick set gives an empty list,
      ' which the next line turns into a cancel.
      values = Getters.GH_DimensionGetter.GetDimensions().Select(Function(x) New GH_RadialDimension(DirectCast(x.Value, RadialDimension))).ToList()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return (New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Radial dimension parameter",
        .Description = "Represents a collection of radial dimensions.",
        .ContactURI = "https://forum.example/"
      }).HtmlFormat()
    End Function

#Region " Drawing "
    Private _hidden As Boolean = False

    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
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

    ''' <summary>
    ''' Left empty because dimensions are previewed only as wires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and shaded modes draw the same wires; any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe : Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded : Preview_DrawWires(args)
      End Select
    End Sub
#End Region

#Region " IO "
    ''' <summary>
    ''' Reading forwards unchanged to the base class.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

#Region " Baking "
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the volatile data is not empty.
        Return Not Me.m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards Nothing as the attributes, so each item bakes without caller-supplied attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If Me.m_data Is Nothing Then Return

      Dim count = 0
      ' Null entries in the data are skipped and never reach the bake call.
      For Each iter In Me.m_data
        If iter Is Nothing Then Continue For
        Dim annotation = DirectCast(iter, GH_RadialDimension)
        ' unique_id starts as Guid.Empty for each item, so an id from an earlier item can never
        ' carry over.
        Dim unique_id = Guid.Empty
        If annotation IsNot Nothing Then
          ' The id filled in by the bake is added to obj_ids, one per successfully baked item, in tree
          ' order.
          If annotation.BakeGeometry(doc, att, unique_id) Then
            obj_ids.Add(unique_id)
            count += 1
          End If
        End If
      Next
    End Sub
#End Region

  End Class
End Namespace
