' Defines two geometry parameters, one for SubD objects and one for surfaces, which follow the
' same pattern. Values are fetched from the Rhino model through getter classes, preview drawing
' goes to the base Preview_ helpers, and baking passes m_data to a GH_BakeUtility bound to the
' owning document. The surface parameter adds a reparameterize toggle. When it is on, each
' collected surface whose face domains are not both 0 to 1 is replaced by a duplicate with unit
' domains and an empty reference ID. The toggle shows as a state tag, is cleared by RemoveEffects,
' and is persisted under "Reparameterize". Read still accepts the legacy "UnitizeStream" key.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports GHC = Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_SubD
    Inherits GH_PersistentGeometryParam(Of GH_SubD)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("细分", "SubD", "包含一组细分曲面", "参数", "几何"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_SubD
      Return New GH_SubD()
    End Function

    ''' <summary>
    ''' Only a raw Rhino SubD is wrapped directly. Any other input returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_SubD
      Dim subd As Rhino.Geometry.SubD = TryCast(data, Rhino.Geometry.SubD)
      If (Not subd Is Nothing) Then
        Return New GH_SubD(subd)
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' A getter result of Nothing, for example when the user aborts, maps to cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_SubD) As GH_GetterResult
      value = Getters.GH_SubDGetter.GetSubD()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' A null list and an empty list both count as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_SubD)) As GH_GetterResult
      values = Getters.GH_SubDGetter.GetSubDs()
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_SubD_24x24
      End Get
    End Property

#Region "preview"

    Private m_hidden As Boolean = False
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    ''' <summary>
    ''' The empty body contributes no render geometry.
    ''' </summary>
    <Obsolete>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Overloads Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

#End Region

#Region "baking"

    ''' <summary>
    ''' Baking is offered whenever m_data holds content.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' This overload passes Nothing for the attributes.
    ''' </summary>
    Public Overloads Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' A new utility is created for each call. Baked IDs are appended to the caller's list without
    ''' clearing it first.
    ''' </summary>
    Public Overloads Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bk As New GH_BakeUtility(OnPingDocument())
      bk.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bk.BakedIds)
    End Sub

#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{89CD1A12-0007-4581-99BA-66578665E610}")
      End Get
    End Property

  End Class

  Public Class Param_Surface
    Inherits GH_PersistentGeometryParam(Of GH_Surface)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

#Region "constructors"

    ''' <summary>
    ''' Off by default. RemoveEffects and Read both reset it to False.
    ''' </summary>
    Private m_reparameterize As Boolean = False

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("曲面", "Srf", "包含一组通用曲面", "参数", "几何"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Surface
      Return New GH_Surface()
    End Function

    ''' <summary>
    ''' A getter result of Nothing maps to cancel, matching the SubD parameter.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Surface) As GH_GetterResult
      value = Getters.GH_SurfaceGetter.GetSurface()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Surface)) As GH_GetterResult
      values = Getters.GH_SurfaceGetter.GetSurfaces()
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' Clearing effects turns off reparameterization along with the base modifiers.
    ''' </summary>
    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      m_reparameterize = False
    End Sub

    Public Property Reparameterize As Boolean
      Get
        Return m_reparameterize
      End Get
      Set(value As Boolean)
        m_reparameterize = value
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        ' The tag lets the canvas show that reparameterization is active.
        If m_reparameterize Then tags.Add(New GH_StateTag_Reparameterize())
        Return tags
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The item is checked when the flag is on. It is moved relative to the existing modifier
      ' items named in the array, and the names must match their menu text.
      Menu_MoveItem(Menu_AppendItem(menu, "归一化", AddressOf Menu_ReparameterizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, m_reparameterize), {"简化", "嫁接", "拍平", "反转"})
    End Sub

    ''' <summary>
    ''' An output's data comes from its owner, so the owner is expired as well to regenerate the
    ''' data. Inputs need only their own solution expired.
    ''' </summary>
    Private Sub Menu_ReparameterizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      m_reparameterize = Not m_reparameterize
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub

#End Region

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Surface_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Surface"
      End Get
    End Property

    ''' <summary>
    ''' The help text lists the reparameterize option, which forces U and V domains to 0.0 to 1.0.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As New GHC.GH_HtmlFormatter(Me) With {
        .Title = "曲面 参数",
        .Description = "表示一组曲面几何。曲面几何是 Grasshopper 中所有曲面类型的通用基类。" & vbLf &
        "曲面参数 可以存储持久数据，您可以通过参数菜单设置持久记录（内化数据）。",
        .ContactURI = "https://discourse.example/"
      }
      html.AddRemark("曲面数据既可在 Grasshopper 网络内部由其他组件继承而来，也可引用 Rhino 模型中的现有对象。若引用 Rhino 中的曲面，当前 Grasshopper 网络将依赖该 Rhino 模型。", GHC.GH_HtmlFormatterPalette.Black, GHC.GH_HtmlFormatterPalette.White)
      html.AddRemark("Grasshopper中的曲面几何支持修剪曲线，这是它与OpenNurbs曲面的不同之处。处理曲面的组件通常也能智能地将修剪考虑在内。如果想要对基础曲面进行操作，必须首先使用““取消修剪””组件对其进行取消修剪处理。", GHC.GH_HtmlFormatterPalette.Black, GHC.GH_HtmlFormatterPalette.White)
      html.AddRemark("曲面几何可以有任何固有的参数域，这取决于所表示的曲面子类型以及所使用的创建方法。不过，通过在参数右键菜单中启用““归一化””选项，所有局部曲面的U向和V向参数域都将强制设为单位域（0.0~1.0）。", GHC.GH_HtmlFormatterPalette.Black, GHC.GH_HtmlFormatterPalette.White)
      html.AddRemark("曲面几何体可以从所有其他曲面类型实例化自身，例如球体、圆柱体单面凹凸体和圆锥体等等。", GHC.GH_HtmlFormatterPalette.Black, GHC.GH_HtmlFormatterPalette.White)
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GHC.GH_HtmlFormatterPalette.Black, GHC.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat

    End Function

#Region "preview"

    Private m_hidden As Boolean = False
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    <Obsolete>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Overloads Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
      'Surfaces do not have individual Render Geometry
    End Sub

#End Region

#Region "baking"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overloads Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bk As New GH_BakeUtility(OnPingDocument())
      bk.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bk.BakedIds)
    End Sub

#End Region

    ''' <summary>
    ''' The base collects the data first, and this method then rewrites items in place within each
    ''' branch.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()

      If m_reparameterize Then
        For Each branch As List(Of GH_Surface) In m_data.Branches
          For i As Integer = 0 To branch.Count - 1
            Dim value As GH_Surface = branch(i)
            ' Null items and surfaces without a Face are left unchanged.
            If value Is Nothing OrElse value.Face Is Nothing Then Continue For

            Dim domain_u As Interval = value.Face.Domain(0)
            Dim domain_v As Interval = value.Face.Domain(1)

            ' Surfaces already at a unit domain in both directions are kept as they are. For
            ' example, U 0 to 10 and V 0 to 1 fails this test, so both domains become 0 to 1 on a
            ' duplicate.
            If domain_u.T0 = 0.0# AndAlso domain_u.T1 = 1.0# AndAlso domain_v.T0 = 0.0# AndAlso domain_v.T1 = 1.0# Then Continue For


            ' Working on a duplicate keeps the original upstream surface unmodified.
            Dim dupe As GH_Surface = value.DuplicateSurface()
            dupe.Face.SetDomain(0, New Interval(0.0#, 1.0#))
            dupe.Face.SetDomain(1, New Interval(0.0#, 1.0#))
            ' The reference ID is cleared so the altered surface is no longer tied to a referenced
            ' Rhino object.
            dupe.ReferenceID = Guid.Empty

            branch(i) = dupe
          Next
        Next
      End If
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{DEAF8653-5528-4286-807C-3DE8B8DAD781}")
      End Get
    End Property

#Region "(de)serialization"

    ''' <summary>
    ''' The key is written only when the flag is True, and an absent key reads back as False.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)

      If m_reparameterize Then writer.SetBoolean("Reparameterize", m_reparameterize)

      Return rc
    End Function

    ''' <summary>
    ''' The legacy "UnitizeStream" key takes precedence and returns early. Otherwise
    ''' "Reparameterize" is read if it exists.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      m_reparameterize = False

      If reader.ItemExists("UnitizeStream") Then
        m_reparameterize = reader.GetBoolean("UnitizeStream")
        Return rc
      End If

      reader.TryGetBoolean("Reparameterize", m_reparameterize)

      Return rc
    End Function

#End Region

  End Class


End Namespace
