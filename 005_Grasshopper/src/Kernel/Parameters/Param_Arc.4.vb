' Holds circular arcs as a persistent parameter. Incoming objects are wrapped as GH_Arc, and users
' can also pick arcs through the getter prompts. The stored data can be baked into a Rhino
' document or drawn as wires in viewport previews. The bake and preview members all read the same
' inherited m_data collection, so they reflect whatever the last solution stored. Baking is handed
' to each item's own bake routine, and the preview clipping box is the union of the valid arcs'
' boxes.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Arc
    Inherits GH_PersistentParam(Of GH_Arc)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Circular Arc", "Arc", "Contains a collection of circular arcs", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Arc
      Return New GH_Arc()
    End Function

    ''' <summary>
    ''' Only a boxed Rhino Arc value is wrapped directly here; every other input, including arc-like
    ''' curves, makes this method return Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Arc
      If (TypeOf data Is Arc) Then
        Return New GH_Arc(DirectCast(data, Arc))
      End If

      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{04D3EACE-DEAA-475e-9E69-8F804D687998}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Arc_24x24
      End Get
    End Property

#Region "Input/output"

    ''' <summary>
    ''' The getter returns Nothing when the user aborts the pick, and that is reported as a cancel
    ''' rather than stored as an empty record.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As GH_GetterResult
      value = Getters.GH_ArcGetter.GetArc()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Arc)) As GH_GetterResult
      values = Getters.GH_ArcGetter.GetArcs()
      ' A null result and an empty list both count as cancel, so at least one arc must be picked
      ' for success.
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#End Region

#Region "Menu_Items"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Arc parameter"
      html.Description = "Represents a collection of Circular Arc primitives. Arcs are stored as parametric (non-nurbs) curves " &
                         "internally and can thus not be linked to arc-like curve objects in the Rhino model since arcs in Rhino " &
                         "are not guaranteed to remain arcs; both linear transforms and morphs might turn them into elliptical arcs " &
                         "or nurbs curves. <BR> <BR> " & Environment.NewLine &
                         "Arc parameters are capable of storing persistent data. You can set the persistent records through the " &
                         "parameter menu."
      html.ContactURI = "contact@plugin.example"
      html.AddRemark("Arcs can instantiate themselves from other parametric circles and arcs and from arc-like curves. Although Arc " &
                     "parameters do not accept Rhino object references, they are able to recognize arc-like nurbs curves when they " &
                     "are offered as input. This means you can sometimes feed arcs and circles through components that accept and " &
                     "output curve geometry and still end up with valid arcs on the other end.",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#End Region

#Region "bake"

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the parameter holds data; null entries still make the
        ' collection non-empty and are skipped later during baking.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing for the attributes makes the other overload fall back to the document's
      ' default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      ' Each stored entry bakes itself, and the ids of created objects are appended to the
      ' caller's list, which is not cleared first.
      For Each item As IGH_BakeAwareData In m_data
        If (item Is Nothing) Then
          Continue For
        End If

        Dim id As Guid
        ' The id is only used when the item reports success, so a failed bake adds nothing to
        ' obj_ids.
        If (item.BakeGeometry(doc, att, id)) Then
          obj_ids.Add(id)
        End If
      Next
    End Sub

#End Region

#Region "preview"

    ''' <summary>
    ''' Backing field for Hidden; it starts False, so the parameter is previewed by default.
    ''' </summary>
    Dim m_hidden As Boolean = False
    Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Starting from an empty box means empty or all-invalid data returns BoundingBox.Empty;
        ' null and invalid arcs never contribute.
        Dim bbox As BoundingBox = BoundingBox.Empty
        If m_data.IsEmpty Then Return bbox

        For Each item As GH_Arc In m_data.NonNulls
          If (Not item.IsValid) Then Continue For
          bbox.Union(item.Boundingbox)
        Next

        Return bbox
      End Get
    End Property

    ''' <summary>
    ''' Arcs are curves without surfaces, so nothing is shaded and only the wire pass draws them.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'Do nothing
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wire drawing uses the inherited Preview_DrawWires helper.
      Preview_DrawWires(args)
    End Sub

#End Region

  End Class
End Namespace
