' Defines a persistent parameter for annotation leaders, wrapping Rhino Leader objects in
' GH_Leader goo. Values come from a cast of a Leader or from GH_LeaderGetter prompts for one or
' several leaders. The preview draws wires only, in wireframe and shaded modes, with visibility
' held in _hidden. Baking gives all stored data to a GH_BakeUtility tied to the owning document
' and appends the ids it reports.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter that holds Leader geometry.
  ''' </summary>
  Public Class Param_Leader
    Inherits GH_PersistentGeometryParam(Of GH_Leader)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Param_Leader class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Leader", "Leader", "Contains a collection of leaders", "Params", "Geometry"))
      ' The preview starts visible, and Hidden reads and writes this field.
      _hidden = False
    End Sub

#Region "Boilerplate component based methods"
    Protected Overrides Function InstantiateT() As GH_Leader
      Return New GH_Leader()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Leader
      ' Only a Leader is wrapped. Other objects yield Nothing.
      If TypeOf data Is Leader Then
        Return New GH_Leader(DirectCast(data, Leader))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Leader) As GH_GetterResult
      value = GH_LeaderGetter.GetLeader()
      ' A Nothing result from the getter means cancel, and any leader means success.
      Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Leader)) As GH_GetterResult
      values = GH_LeaderGetter.GetLeaders()
      ' A Nothing list and an empty list are both cancel, so success implies at least one leader.
      Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The Guid comes from a constant literal and identifies the parameter type, so it must not
        ' be edited.
        Return New Guid("{445f328a-45b3-4c67-a784-dc354a8992cd}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The Or merges the quarternary placement with the dropdown flag.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Leader_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim helper = New GUI.HTML.GH_HtmlFormatter(Me) With
        {
        .Title = "Leader parameter",
        .Description = "Represents a collection of leaders.",
        .ContactURI = "https://forum.example/"
        }

      Return helper.HtmlFormat()
    End Function

#Region "Leader Preview"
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
      ' Wireframe and Shaded both draw wires, and other modes draw nothing. With
      ' DrawViewportMeshes empty, leaders never draw meshes.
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
      ' OnPingDocument supplies the owning Grasshopper document for the utility.
      Dim baker As New GH_BakeUtility(OnPingDocument())
      baker.BakeObjects(m_data, att, doc)
      ' BakedIds is appended, so earlier entries in obj_ids remain.
      obj_ids.AddRange(baker.BakedIds)
    End Sub

  End Class
End Namespace
