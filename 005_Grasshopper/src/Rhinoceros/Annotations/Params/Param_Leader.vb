' Wraps Rhino Leader annotations in GH_Leader and holds them as a persistent Grasshopper
' parameter. Leaders enter by casting, by the Rhino picking getters or from saved data, and are
' stored in the base class's m_data tree. The preview draws that tree as wires and bounds it with
' the base clipping-box helper. Baking sends each non-null item to its own BakeGeometry and
' records the id of every leader that bakes successfully.
Imports System.Windows.Forms
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Imports Grasshopper.Getters

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Leader parameter.
  ''' </summary>
  Public Class Param_Leader
    Inherits GH_PersistentGeometryParam(Of GH_Leader)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Fields"
    ''' <summary>
    ''' Backing field for Hidden; it starts as False, so leaders are previewed until they are
    ''' hidden.
    ''' </summary>
    Private _hidden As Boolean = False
#End Region

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Leader", "Leader", "Contains a collection of leaders", "Params", "Geometry"))
    End Sub
#End Region

#Region "GetterAids"
    Protected Overrides Function InstantiateT() As GH_Leader
      Return New GH_Leader()
    End Function
    Protected Overrides Function PreferredCast(data As Object) As GH_Leader
      ' Wraps only a Rhino Leader or a subclass; Nothing and every other type return Nothing,
      ' meaning there is no preferred conversion.
      If TypeOf data Is Leader Then Return New GH_Leader(CType(data, Leader))
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Leader) As GH_GetterResult
      value = GH_LeaderGetter.GetLeader()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Leader)) As GH_GetterResult
      values = GH_LeaderGetter.GetLeaders()
      ' A Nothing list and an empty list both map to cancel, so success always means at least one
      ' leader was picked.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Component Settings"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Constructed fresh on each get, but always with the same value, so the type id stays
        ' fixed.
        Return New Guid("{445f328a-45b3-4c67-a784-dc354a8992cd}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The two flags are joined with Or, which sets both the quarternary section and dropdown
        ' placement.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Leader_24x24
      End Get
    End Property
#End Region

#Region "Serialization"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim format As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Leader parameter",
        .Description = "Represents a collection of leaders.",
        .ContactURI = "https://forum.example/"
      }
      Return format.HtmlFormat()
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Passes straight through to the base reader, so this class adds no fields of its own to the
      ' stored data.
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
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Empty because leaders have no mesh preview; all of their drawing is done by
    ''' DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and Shaded modes draw identical wires; any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is offered only while the data tree holds at least one item.
        Return Not Me.m_data.IsEmpty
      End Get
    End Property
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The overload without attributes hands Nothing to the full overload, which passes it on to
      ' each leader.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The caller's obj_ids is only appended to; for four leaders where one bake returns False,
      ' three ids are added.
      If m_data IsNot Nothing Then
        For Each obj As Object In m_data
          If obj IsNot Nothing Then
            ' CType throws InvalidCastException for any stored item that is not a GH_Leader.
            Dim leader As GH_Leader = CType(obj, GH_Leader)
            ' Declared per item, so each bake starts from Guid.Empty rather than from the id of
            ' the previous leader.
            Dim objectId As Guid = Guid.Empty
            If leader IsNot Nothing Then
              ' The id is recorded only when the leader reports success; a failed leader adds
              ' nothing, so obj_ids lists only objects actually baked.
              If leader.BakeGeometry(doc, att, objectId) Then
                obj_ids.Add(objectId)
              End If
            End If
          End If
        Next
      End If
    End Sub
#End Region

  End Class

End Namespace
