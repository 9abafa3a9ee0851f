' Surface parameter that adds viewport preview, baking and an optional reparameterize modifier to
' the persistent geometry parameter base. Surfaces are picked in Rhino through GH_SurfaceGetter.
' When the Reparameterize toggle (m_reparameterize) is on, OnVolatileDataCollected replaces each
' surface whose u or v domain is not exactly 0 to 1 with a copy remapped to the unit interval, and
' StateTags shows a tag for it. RemoveEffects clears the flag, and Write/Read persist it, with
' Read also accepting a second key name.
Imports Rhino
Imports Rhino.Geometry
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Grasshopper Surface based parameter.
  ''' </summary>
  Public Class Param_Surface
    Inherits GH_PersistentGeometryParam(Of GH_Surface)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

#Region "Constructors, Destructors and Duplication"
    ''' <summary>
    ''' Initializes a new instance of the Param_Surface class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("曲面", "Srf", "包含一组通用曲面", "Params", "Geometry"))
    End Sub
#End Region

#Region "Prompting"
    Protected Overrides Function InstantiateT() As GH_Surface
      Return New GH_Surface()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Surface) As GH_GetterResult
      value = Getters.GH_SurfaceGetter.GetSurface
      ' A Nothing result from the getter is reported as a cancelled prompt.
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Surface)) As GH_GetterResult
      values = Getters.GH_SurfaceGetter.GetSurfaces
      ' Both a Nothing list and an empty list count as cancelled.
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "State management"
    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clearing effects also switches reparameterization off, which removes its state tag.
      m_reparameterize = False
    End Sub
    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim tags = MyBase.StateTags
        ' The reparameterize tag is added only while the modifier is active.
        If (m_reparameterize) Then tags.Add(New GH_StateTag_Reparameterize)
        Return tags
      End Get
    End Property
#End Region

#Region "Menu Items"
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      Dim item As ToolStripMenuItem = Menu_AppendItem(menu, "重参数化(&R)", AddressOf Menu_ReparameterizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, m_reparameterize)
      ' Repositions the new item relative to the named existing entries instead of leaving it at
      ' the end of the menu.
      Menu_MoveItem(item, "简化(&Simplify)", "Graft", "Flatten", "Reverse")
    End Sub
    Private Sub Menu_ReparameterizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      m_reparameterize = Not m_reparameterize
      ' For output parameters the owning component is expired as well, so the data is produced
      ' again before the modifier is applied.
      If (Kind = GH_ParamKind.output) Then ExpireOwner()
      Me.ExpireSolution(True)
    End Sub
#End Region

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Surface_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Surface"
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {
            .Title = "曲面(Surface)参数",
            .Description = "表示一组曲面几何体。曲面几何体是Grasshopper中全部曲面类型的共同特征.",
            .ContactURI = "https://forum.example/"
        }
      help.AddRemark("曲面数据可以从Grasshopper网络中的其他电池继承，也可以在Rhino模型中引用对象。若你引用现有的曲面对象，则此Grasshopper网络将依赖于你当前的Rhino模型.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("Grasshopper中的曲面几何体支持修剪曲线，将其与OpenNurbs曲面区分开来。处理曲面的电池往往可以处理已修剪曲面。若要操作底层基础曲面(未修剪的原曲面)，则必须先使用取消修剪(Untrim)电池对其进行处理.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("曲面几何体可以具有任何内在参数区间，这取决于曲面的子类型和使用的创建方法。但是，通过在参数菜单中启用““重参数化””选项，全部本地曲面的u和v方向都将强制变为单位区间(0.0〜1.0).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("曲面几何体可以从其他全部曲面类型实例化，例如球体，圆柱体，单面Brep和锥体等.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return help.HtmlFormat
    End Function

#Region "IPreviewObject Members"
    Dim m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal Value As Boolean)
        m_hidden = Value
      End Set
    End Property
    ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Preview bounds and drawing are delegated to the base class Preview_ helpers.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IRenderAwareObject Members"
    <Obsolete()>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(ByVal args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
    ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the collected data tree contains something.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The overload without attributes passes Nothing for the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Baked object ids are appended to the caller's list, which is not cleared first.
      Dim bakeUtil As New GH_BakeUtility(OnPingDocument)
      bakeUtil.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bakeUtil.BakedIds)
    End Sub
#End Region

#Region "Unitizing Code"
    Private m_reparameterize As Boolean = False

    ''' <summary>
    ''' Invoked every time data from volatile sources is collected by this parameter.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      ' The base call runs first so the reparameterization sees the freshly collected data.
      MyBase.OnVolatileDataCollected()
      If Not m_reparameterize Then Exit Sub

      For Each branch In m_data.Branches
        For i As Integer = 0 To branch.Count - 1
          Dim item = branch(i)
          If (item Is Nothing) Then Continue For
          ' Items without a Face cannot be remapped and are left unchanged.
          If (item.Face Is Nothing) Then Continue For

          Dim domain_u = (item.Face.Domain(0))
          Dim domain_v = (item.Face.Domain(1))

          ' Exact comparisons: a u domain of [2.0, 5.0] with a v domain of [0, 1] triggers the
          ' remap and both become [0, 1], while a surface already exactly on [0, 1] × [0, 1] keeps
          ' the same instance.
          If (domain_u.T0 <> 0.0 OrElse domain_u.T1 <> 1.0 OrElse domain_v.T0 <> 0.0 OrElse domain_v.T1 <> 1.0) Then
            ' The surface is duplicated rather than edited in place, so the original goo instance
            ' is not modified.
            Dim new_surface = item.DuplicateSurface()
            new_surface.Face.SetDomain(0, New Interval(0.0, 1.0))
            new_surface.Face.SetDomain(1, New Interval(0.0, 1.0))
            ' The remapped copy gets an empty ReferenceID, so it no longer carries the id of the
            ' referenced object.
            new_surface.ReferenceID = Guid.Empty
            branch(i) = new_surface
          End If
        Next
      Next
    End Sub
#End Region

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{DEAF8653-5528-4286-807C-3DE8B8DAD781}")
      End Get
    End Property

#Region "IO"
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)
      ' The flag is written only when True; Read defaults to False, so an absent key means off.
      If (m_reparameterize) Then writer.SetBoolean("Reparameterize", m_reparameterize)
      Return rc
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      m_reparameterize = False
      ' If "UnitizeStream" exists it decides the flag, and "Reparameterize" is not consulted.
      If (reader.ItemExists("UnitizeStream")) Then
        m_reparameterize = reader.GetBoolean("UnitizeStream")
      Else
        reader.TryGetBoolean("Reparameterize", m_reparameterize)
      End If

      Return rc
    End Function
#End Region

  End Class
End Namespace
