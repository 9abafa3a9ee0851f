' Defines the Grasshopper parameter that stores linear dimensions as GH_LinearDimension goo around
' Rhino LinearDimension geometry. Data enters by casting, through the GH_LinearDimensionGetter
' prompts or from saved files. It is shown in viewports as wires only and can be baked into a
' Rhino document. Baking walks the stored items in order and adds an object id to the caller's
' list for each item whose bake succeeds.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_LinearDimension
    Inherits GH_PersistentGeometryParam(Of GH_LinearDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Linear Dimension", "Linear Dimension", "Contains a collection of linear dimensions", "Rhino", "Annotations"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_LinearDimension
      Return New GH_LinearDimension
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_LinearDimension
      ' Only raw LinearDimension geometry is wrapped; existing goo and other types return Nothing.
      If TypeOf data Is LinearDimension Then Return New GH_LinearDimension(DirectCast(data, LinearDimension))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_LinearDimension) As GH_GetterResult
      ' Nothing from the getter means no dimension was picked and becomes cancel.
      value = Getters.GH_LinearDimensionGetter.GetLinearDimension()
      If value Is Nothing Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_LinearDimension)) As GH_GetterResult
      values = Getters.GH_LinearDimensionGetter.GetLinearDimensions()
      ' A Nothing list and a zero-length list are both reported as cancel.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Fixed identifier saved with documents; keep it unchanged so existing files still resolve to
    ''' this class.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{ba477838-8571-4bfe-8e3c-cd71bd946d7d}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Dimension_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help = New GUI.HTML.GH_HtmlFormatter(Me) With {
          .Title = "Linear dimension parameter",
          .Description = "Represents a collection of linear dimensions.",
          .ContactURI = "https://forum.example/"}

      Return help.HtmlFormat()
    End Function

    ''' <summary>
    ''' Pure pass-through to the base read.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function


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
        ' Computed by the base helper each time the property is read, not cached here.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Nothing is drawn in the mesh pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Modes other than Wireframe and Shaded show nothing.
      Select Case (args.Document.PreviewMode)
        Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake ability depends only on whether the data structure is empty, not on whether its
        ' items are valid.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Skips Nothing items, casts each remaining one, and appends the id only when the goo's
    ''' BakeGeometry returns True. With three stored dimensions, one of which fails to bake, obj_ids
    ''' gains two entries.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If m_data IsNot Nothing Then
        Dim count As Integer = 0
        For Each goo As Object In m_data
          If goo Is Nothing Then Continue For

          ' Any item that is not GH_LinearDimension makes DirectCast throw, which ends the bake
          ' loop.
          Dim linearDimensionGoo As GH_LinearDimension = DirectCast(goo, GH_LinearDimension)

          Dim bakedId As Guid = Guid.Empty
          If linearDimensionGoo IsNot Nothing Then
            If linearDimensionGoo.BakeGeometry(doc, att, bakedId) Then
              obj_ids.Add(bakedId)
              count += 1
            End If
          End If
        Next
      End If

    End Sub
  End Class
End Namespace
