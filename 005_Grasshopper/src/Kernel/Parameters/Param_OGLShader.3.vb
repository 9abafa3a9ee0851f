' A parameter holding display materials as GH_Material. Persistent values are chosen from the
' active Rhino document's render materials, and each pick replaces the persistent data with a
' single material that refers to the chosen material's id. Viewport prompting is cancelled and its
' menu entries are suppressed, so this material list is the menu's only way to set a value.
Imports System.Windows.Forms
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Rhino

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_OGLShader
    Inherits GH_PersistentParam(Of GH_Material)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("着色", "Shader", "包含一组显示材质", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Material
      Return New GH_Material()
    End Function
    ''' <summary>
    ''' The submenu starts disabled. It is returned as is when no Rhino document is active, and is
    ''' enabled only if at least one material is listed.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim menu_one_item As New ToolStripMenuItem("设置一个材质(&S)")
      menu_one_item.Enabled = False

      Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
      If (doc Is Nothing) Then Return menu_one_item

      For Each rm As Rhino.Render.RenderMaterial In doc.RenderMaterials
        Dim name As String = rm.Name
        Dim id As Guid = rm.Id

        ' Known built-in material types get a type suffix on their menu label. Other types keep
        ' their plain name.
        If rm.TypeId = Rhino.Render.RenderMaterial.GemMaterialGuid Then
          name = name & " (宝石)"
        ElseIf rm.TypeId = Rhino.Render.RenderMaterial.GlassMaterialGuid Then
          name = name & " (玻璃)"
        ElseIf rm.TypeId = Rhino.Render.RenderMaterial.MetalMaterialGuid Then
          name = name & " (金属)"
        ElseIf rm.TypeId = Rhino.Render.RenderMaterial.PaintMaterialGuid Then
          name = name & " (油漆)"
        ElseIf rm.TypeId = Rhino.Render.RenderMaterial.PictureMaterialGuid Then
          name = name & " (图像)"
        ElseIf rm.TypeId = Rhino.Render.RenderMaterial.PlasterMaterialGuid Then
          name = name & " (石膏)"
        ElseIf rm.TypeId = Rhino.Render.RenderMaterial.PlasticMaterialGuid Then
          name = name & " (塑料)"
        End If

        Dim item As ToolStripItem = menu_one_item.DropDownItems.Add(name)
        AddHandler item.Click, AddressOf MaterialClick
        ' The material id is stored in the item's Tag, where MaterialClick reads it back.
        item.Tag = id

        Dim bmp As Bitmap = Nothing
        ' A 16 by 16 icon, scaled for the UI by UiAdjust, is requested. The image is set only if a
        ' bitmap was returned.
        rm.Icon(New System.Drawing.Size(Global_Proc.UiAdjust(16), Global_Proc.UiAdjust(16)), bmp)
        If Not bmp Is Nothing Then item.Image = bmp
        ' Scaling is disabled so the icon, already produced at UI size, is not resized by the
        ' menu.
        item.ImageScaling = ToolStripItemImageScaling.None
      Next

      menu_one_item.Enabled = menu_one_item.DropDownItems.Count > 0
      Return menu_one_item
    End Function
    ''' <summary>
    ''' The sender must be a ToolStripItem whose Tag holds a Guid, as set when the menu was built.
    ''' The undo record is taken before persistent data is cleared, and the solution then expires so
    ''' the new single material flows downstream.
    ''' </summary>
    Private Sub MaterialClick(sender As Object, e As EventArgs)
      Dim obj As ToolStripItem = TryCast(sender, ToolStripItem)
      If (obj Is Nothing) Then Return

      Dim z As Guid = DirectCast(obj.Tag, Guid)
      Dim g As New GH_Material(z)

      Me.RecordUndoEvent("设置材质: " & obj.Text)
      Me.PersistentData.Clear()
      Me.PersistentData.Append(g)
      Me.ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Both prompts cancel, so materials cannot be picked from the viewport.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Material) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Material)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return CType(GH_Exposure.tertiary Or GH_Exposure.dropdown, GH_Exposure)
      End Get
    End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_OGLShader_24x24
    End Get
  End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Shader"
      End Get
    End Property
    ''' <summary>
    ''' These empty overrides remove the prompt entries from the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    End Sub

#Region "HTML help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me)
      help.Title = "材质(Shader)参数"
      help.Description = "表示一组材质(着色材质)值。材质在几何体的实时显示和渲染显示时使用。Grasshopper材质基于Rhino基础材质，支持多种设置，大多数设置可以在视窗中实时查看。<BR><BR>" & Environment.NewLine &
        "此外，Grasshopper材质还可以引用RDK材质，它能包含程序与位图纹理和嵌套子材质。请注意，全部高级RDK材质在OpenGL绘制过程中都将降级为Rhino基础材质。若你没有安装RDK(或者你的版本太旧)，RDK菜单选项将被禁用。<BR> <BR>" &
        Environment.NewLine & Environment.NewLine & _
        "色彩通道:" & Environment.NewLine & _
        "<DL>" & Environment.NewLine & _
        "<DT>漫反射<dd>漫反射通道代表基础色彩。该通道依赖于照明." & Environment.NewLine & _
        "<DT>自发光<dd>自发光通道色彩是被添加到独立于照明方案的漫反射通道色彩。它可以用来使物体在‘黑暗中发光’." & Environment.NewLine & _
        "<DT>镜面<dd>镜面通道控制高光区域的色彩。镜面色彩与灯光色彩混合." & Environment.NewLine & _
        "<DT>环境<dd>环境通道非常类似于自发光，但在OpenGL视窗中不可见." & Environment.NewLine & _
        "<DT>反射<dd>反射通道影响反射对象的色彩。此通道对OpenGL视窗没有明显的影响." & Environment.NewLine & _
        "<DT>透明<dd>透明通道影响折射对象的色彩。此通道对OpenGL视窗没有明显的影响." & Environment.NewLine & _
        "</DL><BR>" & Environment.NewLine & _
        "值通道:" & Environment.NewLine & _
        "<DL>" & Environment.NewLine & _
        "<DT>IOR<dd>材质的IOR值表示折射率。该属性对OpenGL视图没有视觉效果." & Environment.NewLine & _
        "<DT>名称<dd>名称值是一个可选字段，包含此材质的人性化文本名称." & Environment.NewLine & _
        "<DT>光泽度<dd>光泽度控制高光的大小。低光泽导致清晰的亮点，高光泽导致平滑(和视觉上大)的亮点。零导致没有高光." & Environment.NewLine & _
        "<DT>反射率<dd>反射率控制反射量。此通道对OpenGL视窗没有明显的影响." & Environment.NewLine & _
        "<DT>透明度<dd>透明度可以控制对象的显示效果(反不透明度)." & Environment.NewLine & _
        "</DL><BR>" & Environment.NewLine & _
        "图像通道:" & Environment.NewLine & _
        "<DL>" & Environment.NewLine & _
        "<DT>纹理<dd>指定时，纹理通道将覆盖漫反射通道." & Environment.NewLine & _
        "<DT>凹凸纹理<dd>凹凸通道改变曲面的法向矢量以给人浮雕般的幻觉." & Environment.NewLine & _
        "<DT>透明度<dd>指定时，透明度通道可控制本地不透明度." & Environment.NewLine & _
        "<DT>环境<dd>指定时，环境通道模拟环境反射." & Environment.NewLine & _
        "</DL>"

      help.ContactURI = "https://support.example/"
      help.AddRemark(
        "现在无法在Grasshopper材质上设置自订纹理通道.",
        GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return help.HtmlFormat()
    End Function
#End Region

#Region "Sticky"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' This fixed id identifies the parameter type when documents are saved and loaded.
        Return New Guid("{288CFE66-F3DC-4c9a-BB96-EF81F47FE724}")
      End Get
    End Property
#End Region

  End Class
End Namespace
