' Stores centermarks as a persistent Grasshopper parameter by wrapping Rhino Centermark objects in
' GH_Centermark. Data arrives from casts, the Rhino picking getters or a saved file, and it sits
' in the base class's m_data tree. The preview reads that tree to draw wires and to size its
' clipping box. Baking walks the same tree and collects the id of each item that reports a
' successful bake.
Imports System.Windows.Forms
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Getters
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Centermark parameter.
  ''' </summary>
  Public Class Param_Centermark
    Inherits GH_PersistentGeometryParam(Of GH_Centermark)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Fields"
    ''' <summary>
    ''' Preview visibility flag behind Hidden; False by default, so the centermarks show until the
    ''' user hides them.
    ''' </summary>
    Private _hidden As Boolean = False
#End Region

#Region "Constructors"
    Public Sub New()
      ' The last two arguments are the category and subcategory, which place the parameter under
      ' Params, Geometry.
      MyBase.New(New GH_InstanceDescription("Centermark", "Centermark", "Contains a collection of centermarks", "Params", "Geometry"))
    End Sub
#End Region

#Region "GetterAids"
    Protected Overrides Function InstantiateT() As GH_Centermark
      Return New GH_Centermark()
    End Function
    Protected Overrides Function PreferredCast(data As Object) As GH_Centermark
      ' TypeOf is False for Nothing and for every non-Centermark type, so those inputs fall
      ' through and return Nothing.
      If TypeOf data Is Centermark Then Return New GH_Centermark(CType(data, Centermark))
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Centermark) As GH_GetterResult
      ' The getter's return value becomes the result; when it returns Nothing, the prompt reports
      ' cancel.
      value = GH_CentermarkGetter.GetCentermark()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Centermark)) As GH_GetterResult
      values = GH_CentermarkGetter.GetCentermarks()
      ' Picking nothing is treated like an abort: both a Nothing list and a zero-count list return
      ' cancel.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Component Settings"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A new Guid is built on every get, but it always has the same value, so every instance
        ' shares one type id.
        Return New Guid("{71dfdc22-9723-4c6a-a541-a7b25c66b1a2}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Centermark_24x24
      End Get
    End Property
#End Region

#Region "Serialization"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim format As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Centermark parameter",
        .Description = "Represents a collection of centermarks.",
        .ContactURI = "https://forum.example/"
      }
      Return format.HtmlFormat()
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

#Region "Preview and Bake"
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(ByVal Value As Boolean)
        _hidden = Value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Delegates to the base helper on each access; this class keeps no cached box.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Centermarks have no mesh preview, so this pass draws nothing and the wire pass does all of
    ''' the work.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Only Wireframe and Shaded draw, and both call the same wire routine; any other mode skips
      ' the preview.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the data tree is not empty.
        Return Not Me.m_data.IsEmpty
      End Get
    End Property
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards Nothing as the attributes to the full overload below.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Appends to obj_ids and never clears it; for two valid items where both bakes succeed, the
      ' list grows by two.
      If m_data IsNot Nothing Then
        Dim n_bake As Integer = 0
        For Each obj As Object In m_data
          If obj IsNot Nothing Then
            ' Every item must be a GH_Centermark, because CType throws on any other reference
            ' type.
            Dim cm As GH_Centermark = CType(obj, GH_Centermark)
            ' Reset to Guid.Empty for each item, so a failed bake cannot leave behind the id from
            ' an earlier item.
            Dim objectId As Guid = Guid.Empty
            If cm IsNot Nothing Then
              ' A centermark adds its id only when BakeGeometry succeeds, as it does in
              ' Param_Leader.
              If cm.BakeGeometry(doc, att, objectId) Then
                obj_ids.Add(objectId)
                n_bake += 1
              End If
            End If
          End If
        Next
      End If
    End Sub
#End Region

  End Class

End Namespace
