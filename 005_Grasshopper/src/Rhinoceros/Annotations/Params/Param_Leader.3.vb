' Defines the Grasshopper parameter for leader annotations, wrapping Rhino Leader geometry in
' GH_Leader goo. Items come from casting Rhino leaders, from the GH_LeaderGetter prompts or from
' saved data. The stored items are previewed as wires and baked one by one. The id of each
' successful bake is collected for the caller.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_Leader
    Inherits GH_PersistentGeometryParam(Of GH_Leader)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Leader", "Leader", "Contains a collection of leaders", "Rhino", "Annotations"))

    End Sub

    Protected Overrides Function InstantiateT() As GH_Leader
      Return New GH_Leader
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Leader
      ' A Rhino.Geometry.Leader is wrapped in new goo; any other input, existing goo included,
      ' gives Nothing.
      If TypeOf data Is Rhino.Geometry.Leader Then Return New GH_Leader(DirectCast(data, Rhino.Geometry.Leader))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Leader) As GH_GetterResult
      value = Getters.GH_LeaderGetter.GetLeader()
      If value Is Nothing Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Leader)) As GH_GetterResult
      values = Getters.GH_LeaderGetter.GetLeaders()
      ' A Nothing list and an empty pick both count as cancel.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function


    ''' <summary>
    ''' Type identifier stored in documents; it must not change, or saved files will no longer
    ''' resolve to this class.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{445f328a-45b3-4c67-a784-dc354a8992cd}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Leader_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help = New GUI.HTML.GH_HtmlFormatter(Me) With {
          .Title = "Leader parameter",
          .Description = "Represents a collection of leaders.",
          .ContactURI = "https://forum.example/"}

      Return help.HtmlFormat()
    End Function

    ''' <summary>
    ''' Only forwards to the base class; no extra data is read for leaders.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Preview starts enabled because the field defaults to False.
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
    ''' No mesh pass: leaders are drawn only through DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Only Wireframe and Shaded modes draw anything.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True while the data structure holds any items; Nothing entries are dealt with during the
        ' bake.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' An id is appended only when the goo's BakeGeometry returns True, so obj_ids can end up
    ''' shorter than the item count.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If m_data IsNot Nothing Then
        For Each goo As Object In m_data
          ' DirectCast passes Nothing through but throws on any item that is not GH_Leader, so the
          ' null check can follow the cast.
          Dim leaderGoo As GH_Leader = DirectCast(goo, GH_Leader)
          If (leaderGoo Is Nothing) Then Continue For

          Dim bakedId As Guid = Guid.Empty
          If leaderGoo.BakeGeometry(doc, att, bakedId) Then
            obj_ids.Add(bakedId)
          End If
        Next
      End If
    End Sub
  End Class
End Namespace
