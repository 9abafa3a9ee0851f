' Defines a persistent parameter that holds circular arcs as GH_Arc values and covers prompting,
' help text, baking and viewport preview. Raw Rhino Arc structs take the PreferredCast shortcut,
' and persistent values come from the interactive arc getters. The collected tree in m_data is
' shared by the bake and preview paths. Baking hands the whole tree to a bake utility and reports
' the new object ids. Preview builds a clipping box from the valid arcs and draws wires only.
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI.Canvas
Imports Rhino.DocObjects
Imports Rhino.Collections

Imports System
Imports System.Collections.Generic
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports System.Drawing
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters
  <ParameterAutocomplete(GH_ParameterSide.Input, "{BB59BFFC-F54C-4682-9778-F6C3FE74FCE3}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{23862862-049A-40BE-B558-2418AACBD916}")>
  Public Class Param_Arc
    Inherits GH_PersistentParam(Of GH_Arc)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IRcpAwareObject

#Region " Constructors "

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Circular Arc", "Arc", "Contains a collection of circular arcs", "Params", "Geometry"))
    End Sub

#End Region

#Region "Value Getters"
    ''' <summary>
    ''' Gives the base class an empty GH_Arc to fill whenever it needs a fresh instance of this
    ''' type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Arc
      Return New GH_Arc()
    End Function
    ''' <summary>
    ''' Fast conversion path: only a boxed Rhino Arc struct is wrapped directly, and returning
    ''' Nothing signals that this shortcut does not apply to the incoming object.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Arc
      If TypeOf data Is Arc Then
        Return New GH_Arc(CType(data, Arc))
      End If
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier reported for this parameter type; it must stay constant so that saved
        ' objects of this type resolve to this class again.
        Return New Guid("{04D3EACE-DEAA-475e-9E69-8F804D687998}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Arc_24x24
      End Get
    End Property

    ''' <summary>
    ''' A Nothing result from the getter is treated as the user cancelling, so a success always
    ''' carries an arc.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As GH_GetterResult
      value = GH_ArcGetter.GetArc()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Both Nothing and an empty list count as cancel, so success always means at least one arc was
    ''' picked.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Arc)) As GH_GetterResult
      values = GH_ArcGetter.GetArcs()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#End Region

#Region " UI Methods "

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim str As New GH_HtmlFormatter(Me)
        str.Title = "Arc parameter"
        str.Description = "Represents a collection of Circular Arc primitives. Arcs are stored as parametric (non-nurbs) curves internally and can thus not be linked to arc-like " +
            "curve objects in the Rhino model since arcs in Rhino are not guaranteed to remain arcs; both linear transforms and morphs might turn them into elliptical arcs or nurbs curves. " +
            "<BR> <BR> " + System.Environment.NewLine +
            "Arc parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
        str.ContactURI = "https://discourse.teltera.com/"

        str.AddRemark("Arcs can instantiate themselves from other parametric circles and arcs and from arc-like curves. Although Arc parameters do not accept Rhino object references, " +
            "they are able to recognize arc-like nurbs curves when they are offered as input. This means you can sometimes feed arcs and circles through components that accept " +
            "and output curve geometry and still end up with valid arcs on the other end.",
            GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

        str.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
            GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

        Return str.HtmlFormat()
    End Function

#End Region

#Region " Baking Methods "

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake capability depends only on whether the data tree has any content; an empty tree
        ' reports not bake-capable.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The overload without attributes forwards Nothing as the attributes, so both interface
      ' entry points share one bake path.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility works against the document this parameter belongs to, bakes every item in
      ' m_data with the given attributes, and then appends the created ids to the caller's list
      ' without clearing what was already there.
      Dim bake As New GH_BakeUtility(OnPingDocument)
      bake.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub

#End Region

#Region " RemoteCommunication "
    Public Function PublishRcpItem() As GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      ' Publishes this parameter to the remote panel through the generic persistent-parameter
      ' proxy rather than an arc-specific item.
      Return New GH_PersistentParam(Of GH_Arc).GH_PersistentParamPublishProxy(Me)
    End Function
#End Region

#Region " IGH_PreviewObject Members "

    ''' <summary>
    ''' Preview-off flag behind Hidden; it defaults to False, so arcs are drawn unless the user
    ''' hides them.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return Me.m_hidden
      End Get
      Set(ByVal Value As Boolean)
        Me.m_hidden = Value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Starts from the empty box and unions the box of each non-null, valid arc; with no data
        ' or no valid arc the empty box is returned. Example: arcs spanning x 0–1 and x 2–3 give a
        ' box spanning x 0–3.
        Dim bbox As BoundingBox = BoundingBox.Empty
        If m_data.IsEmpty Then Return bbox

        For Each arc As GH_Arc In m_data.NonNulls
          If arc.IsValid Then
            bbox.Union(arc.Boundingbox)
          End If
        Next

        Return bbox
      End Get
    End Property
    ''' <summary>
    ''' Arcs have no surfaces to shade, so the mesh pass is empty and all drawing happens in the
    ''' wire pass through the shared Preview_DrawWires routine.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

  End Class
End Namespace
