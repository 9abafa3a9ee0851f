Imports System
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino

Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Special

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a TextEntity parameter.
  ''' </summary>
  Public Class Param_TextEntity
    Inherits GH_PersistentGeometryParam(Of GH_TextEntity)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_TextEntity"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("文本实体", "Text Entity", "包含一组文本实体", "参数", "几何"))
    End Sub

    ''' <summary>
    ''' Create an instance of the items that this param is supposed to contain.
    ''' </summary>
    ''' <returns>A new instance of <see cref="GH_TextEntity"/>.</returns>
    Protected Overrides Function InstantiateT() As GH_TextEntity
      Return New GH_TextEntity()
    End Function

    ''' <summary>
    ''' Implementation of <see cref="IGH_PreferredCastSource.PreferredCast"/>.
    ''' </summary>
    ''' <returns>A <see cref="GH_TextEntity"/> if the cast was successful; or Nothing on failure.</returns>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_TextEntity
      If (TypeOf data Is Rhino.Geometry.TextEntity) Then Return New GH_TextEntity(DirectCast(data, Rhino.Geometry.TextEntity))
      Return Nothing
    End Function

    ''' <summary>
    ''' Default implementation of prompt singular.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_TextEntity) As GH_GetterResult
      value = Getters.GH_TextEntityGetter.GetTextEntity()
      If (value Is Nothing) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Default implementation of prompt plural.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_TextEntity)) As Kernel.GH_GetterResult
      values = Getters.GH_TextEntityGetter.GetTextEntities()
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Disables the item from the menu because it cannot BE a source.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub


    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{79A2EB73-658A-41A1-99E6-C12FE3357DE0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Gets an image that represents this object.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextEntity_24x24
      End Get
    End Property


    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "文本实体 参数",
        .Description = "表示一组文本实体。",
        .ContactURI = "https://forum.example/"
      }

      Return html.HtmlFormat()
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#Region "preview"
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(ByVal value As Boolean)
        _hidden = value
      End Set
    End Property
    Private _hidden As Boolean = False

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

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ''no render meshes
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
    ''' <summary>
    ''' Gets a value indicating if this object has a valid geometry to Bake
    ''' </summary>
    ''' <returns>True if there is at least one item available, false otherwise</returns>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' Bake all geometry in this parameter into the Rhino document
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="obj_ids"></param>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' Bake all geometry in this parameter using custom object attributes
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="att"></param>
    ''' <param name="obj_ids"></param>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If (m_data Is Nothing) Then Return

      For Each obj In m_data
        If (obj IsNot Nothing) Then
          Dim id As Guid = Guid.Empty
          If TryCast(obj, IGH_BakeAwareData).BakeGeometry(doc, att, id) Then obj_ids.Add(id)
        End If
      Next
    End Sub
#End Region

  End Class
End Namespace
