' Defines a Grasshopper parameter that stores clipping-plane data as GH_ClippingPlane goo and
' wraps Rhino ClippingPlaneSurface objects. Values arrive in two ways: by casting incoming
' ClippingPlaneSurface data, or by prompting the user through GH_ClippingPlaneGetter for one plane
' or several. The preview members draw wires only, in both wireframe and shaded modes. The Hidden
' property reads and writes the shared _hidden flag. Baking walks the stored data item by item and
' collects the id of each object that an item adds to the Rhino document.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter that holds ClippingPlane geometry.
  ''' </summary>
  Public Class Param_ClippingPlane
    Inherits GH_PersistentGeometryParam(Of GH_ClippingPlane)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Param_ClippingPlane class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Clipping Plane", "Clipping Plane", "Contains a collection of clipping planes", "Params", "Geometry"))
      ' The preview starts visible, and Hidden later reads and writes this same field.
      _hidden = False
    End Sub

#Region "Boilerplate component based methods"
    Protected Overrides Function InstantiateT() As GH_ClippingPlane
      Return New GH_ClippingPlane()
    End Function

    ''' <summary>
    ''' Only a ClippingPlaneSurface is wrapped directly. Any other object yields Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ClippingPlane
      If TypeOf data Is ClippingPlaneSurface Then
        Return New GH_ClippingPlane(DirectCast(data, ClippingPlaneSurface))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ClippingPlane) As GH_GetterResult
      value = GH_ClippingPlaneGetter.GetClippingPlane()
      ' When the getter returns Nothing, the result is cancel. Any returned plane counts as
      ' success, and the ByRef value is overwritten either way.
      Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ClippingPlane)) As GH_GetterResult
      values = GH_ClippingPlaneGetter.GetClippingPlanes()
      ' A Nothing list and an empty list both count as cancel, so success always carries at least
      ' one plane.
      Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A new Guid is parsed from the same literal on every call, so the value never changes.
        ' Editing it gives the parameter a different type identity.
        Return New Guid("{fc1a4891-2ab1-4046-ba56-5caaf5f93645}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The two flags are combined with a bitwise Or, so the parameter carries both the
        ' quarternary placement and the dropdown flag.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ClippingPlane_24x24
      End Get
    End Property


    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim helper = New GUI.HTML.GH_HtmlFormatter(Me) With
        {
        .Title = "Clipping Plane parameter",
        .Description = "Represents a collection of clipping planes.",
        .ContactURI = "https://forum.example/"
        }

      Return helper.HtmlFormat()
    End Function

#Region "Clipping Plane Preview"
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
      ' Wireframe and Shaded both draw wires, and any other preview mode draws nothing.
      ' DrawViewportMeshes is empty, so no shaded surfaces appear.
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
        ' Baking is offered as soon as the stored data holds one item, even if that item later
        ' fails to bake.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing for the attributes, so the three-argument overload receives no explicit
      ' ObjectAttributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If (m_data IsNot Nothing) Then
        ' Items are visited in the data's own enumeration order, and Nothing entries are skipped.
        For Each goo In m_data
          If (goo IsNot Nothing) Then
            Dim id As Guid = Guid.Empty
            ' Each item is expected to implement IGH_BakeAwareData. Its BakeGeometry reports
            ' success and writes the new object id through the ByRef id.
            If (TryCast(goo, IGH_BakeAwareData).BakeGeometry(doc, att, id)) Then
              ' Ids are appended to whatever obj_ids already holds. A failed bake adds nothing, so
              ' three items with one failure add two ids.
              obj_ids.Add(id)
            End If
          End If
        Next
      End If
    End Sub
  End Class
End Namespace
