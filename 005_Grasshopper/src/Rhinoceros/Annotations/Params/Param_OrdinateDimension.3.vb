' Defines a hidden parameter that holds ordinate dimension annotations. It collects them by
' picking in Rhino, previews them as wires and bakes them back into a document. Both the
' conversion and the pick prompts test each object's type and keep only ordinate dimensions, so
' other kinds of dimension in a pick set are dropped. Preview and baking both work on the
' parameter's volatile data. Baking appends one object id per non-null item to the caller's list.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_OrdinateDimension : Inherits GH_PersistentGeometryParam(Of GH_OrdinateDimension) : Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{b23c41cf-6b36-46f1-9843-bcc0d9d69301}")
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
        Return My.Resources.Res_ObjectIcons.Param_OrdinateDimensionSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Ordinate Dimension", "Ordinate Dimension", "Contains a collection of ordinate dimensions", "Rhino", "Annotations"))
    End Sub

    ''' <summary>
    ''' Supplies the blank GH_OrdinateDimension the base persistent parameter uses when it needs a
    ''' new, empty item.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_OrdinateDimension
      Return New GH_OrdinateDimension
    End Function
    ''' <summary>
    ''' Accepts two inputs: an existing GH_OrdinateDimension is returned as the same instance, and a
    ''' raw Rhino OrdinateDimension is wrapped. Anything else returns Nothing for the base
    ''' conversion to handle.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_OrdinateDimension
      If TypeOf data Is GH_OrdinateDimension Then Return DirectCast(data, GH_OrdinateDimension)
      If TypeOf data Is OrdinateDimension Then Return New GH_OrdinateDimension(DirectCast(data, OrdinateDimension))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_OrdinateDimension) As GH_GetterResult
      Dim dimension = Getters.GH_DimensionGetter.GetDimension()
      ' Cancels both when nothing is picked and when the picked dimension is of another kind, such
      ' as a linear one.
      If dimension Is Nothing OrElse Not TypeOf dimension.Value Is OrdinateDimension Then Return GH_GetterResult.cancel
      value = New GH_OrdinateDimension(DirectCast(dimension.Value, OrdinateDimension))
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_OrdinateDimension)) As GH_GetterResult
      Dim dimensions = Getters.GH_DimensionGetter.GetDimensions()
      ' A Nothing result from the getter means the pick was cancelled.
      If dimensions Is Nothing Then Return GH_GetterResult.cancel
      ' Nulls and non-ordinate dimensions are dropped; for example, picking two linear dimensions
      ' and one ordinate dimension yields a one-item list.
      values = dimensions.Where(Function(x) x IsNot Nothing AndAlso TypeOf x.Value Is OrdinateDimension).Select(Function(x) New GH_OrdinateDimension(DirectCast(x.Value, OrdinateDimension))).ToList()
      ' A pick set with no ordinate dimensions leaves an empty list, which cancels.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return (New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Ordinate dimension parameter",
        .Description = "Represents a collection of ordinate dimensions.",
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
      ' Items are visited in the data's own order, so obj_ids follows that order; null entries are
      ' skipped and add no id.
      For Each iter In Me.m_data
        If iter Is Nothing Then Continue For
        Dim annotation = DirectCast(iter, GH_OrdinateDimension)
        Dim unique_id = Guid.Empty
        If annotation IsNot Nothing Then
          ' unique_id starts as Guid.Empty, and the value it holds after the bake call is appended
          ' to obj_ids.
          annotation.BakeGeometry(doc, att, unique_id)
          obj_ids.Add(unique_id)
          count += 1
        End If
      Next
    End Sub
#End Region

  End Class
End Namespace
