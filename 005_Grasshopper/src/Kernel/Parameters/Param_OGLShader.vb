' Provides the shader parameter, whose GH_Material values can refer to render materials in the
' active Rhino document. Data is entered through the single-value menu, which lists the document's
' render materials and tags each item with the material Id. Clicking an item replaces the
' persistent data with one GH_Material built from that Id and expires the solution. Both prompt
' methods return cancel and the prompt menu entries are left empty, so the usual picking routes
' add nothing. The help page is built in code with GH_HtmlFormatter.
Imports System
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Rhino

Namespace Grasshopper.Kernel.Parameters
Public Class Param_OGLShader
	Inherits GH_PersistentParam(Of GH_Material)

	Public Sub New()
		MyBase.New(New GH_InstanceDescription("Shader", "Shader", "Contains a collection of display materials", "Params", "Primitive"))
	End Sub

	Protected Overrides Function InstantiateT() As GH_Material
		Return New GH_Material
	End Function

#Region "Menu and data entry"
	Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
		' Starts disabled and is enabled at the end only when at least one material was listed.
		' With no active document it comes back disabled and empty.
		Dim item As New ToolStripMenuItem("Set one material")
		item.Enabled = False
		Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
		If doc Is Nothing Then Return item
		Dim rm = doc.RenderMaterials
		For Each material As Render.RenderMaterial In rm
			Dim description As String = material.Name
			Dim id As Guid = material.Id

			' Built-in material types get a suffix; a glass material named Window shows as "Window
			' (Glass)". All other types keep the plain name.
			If material.TypeId = Render.RenderMaterial.GemMaterialGuid Then
				description = description & " (Gem)"
			ElseIf material.TypeId = Render.RenderMaterial.GlassMaterialGuid Then
				description = description & " (Glass)"
			ElseIf material.TypeId = Render.RenderMaterial.MetalMaterialGuid Then
				description = description & " (Metal)"
			ElseIf material.TypeId = Render.RenderMaterial.PaintMaterialGuid Then
				description = description & " (Paint)"
			ElseIf material.TypeId = Render.RenderMaterial.PictureMaterialGuid Then
				description = description & " (Picture)"
			ElseIf material.TypeId = Render.RenderMaterial.PlasterMaterialGuid Then
				description = description & " (Plaster)"
			ElseIf material.TypeId = Render.RenderMaterial.PlasticMaterialGuid Then
				description = description & " (Plastic)"
			End If

			Dim MenuItem As ToolStripItem = item.DropDownItems.Add(description)
			AddHandler MenuItem.Click, AddressOf MaterialClick
			' MaterialClick reads the Id back from Tag to build its GH_Material.
			MenuItem.Tag = id

			Dim icon16 As Bitmap = Nothing
			' The icon is requested at the UI-adjusted 16-pixel size. If none comes back the item
			' has no image; with scaling off, a bitmap that does come back is shown at its own
			' size.
			material.Icon(New Size(UiAdjust(16), UiAdjust(16)), icon16)
			If Not icon16 Is Nothing Then MenuItem.Image = icon16
			MenuItem.ImageScaling = ToolStripItemImageScaling.None
		Next

		item.Enabled = item.DropDownItems.Count > 0

		Return item

	End Function
	Private Sub MaterialClick(ByVal sender As Object, ByVal e As EventArgs)

		' A sender that is not a ToolStripItem is ignored.
		Dim item As ToolStripItem = TryCast(sender, ToolStripItem)

		If Not item Is Nothing Then
			Dim id As Guid = CType(item.Tag, Guid)
			Dim gs As New GH_Material(id)
			' The undo record is made before PersistentData changes, so the earlier material can
			' be restored. Its label includes the item text, suffix and all.
			RecordUndoEvent("Set material: " & item.Text)
			' Clear followed by Append leaves exactly one material in the persistent data.
			PersistentData.Clear()
			PersistentData.Append(gs)
			ExpireSolution(True)

		End If
	End Sub
	Protected Overrides Function Prompt_Singular(ByRef value As GH_Material) As GH_GetterResult
		' Both prompts cancel at once without asking, so they never change the data.
		Return GH_GetterResult.cancel
	End Function

	Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Material)) As GH_GetterResult
		Return GH_GetterResult.cancel
	End Function

#End Region

#Region "UI Methods"

	Public Overrides ReadOnly Property Exposure() As GH_Exposure
		Get
			' Combines the dropdown flag with the tertiary band.
			Return GH_Exposure.dropdown Or GH_Exposure.tertiary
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

#End Region

#Region "Contextmenu"

	''' <summary>
	''' Both overrides are empty, so no prompt entries are added to the context menu.
	''' </summary>
	Protected Overrides Sub Menu_AppendPromptOne(menu As System.Windows.Forms.ToolStripDropDown)

	End Sub

	Protected Overrides Sub Menu_AppendPromptMore(menu As System.Windows.Forms.ToolStripDropDown)

	End Sub

#End Region

#Region "HtmlHelp"

	Protected Friend Overrides Function HtmlHelp_Source() As String
		' Composes the page in code: a title, a long description, a contact field and one remark,
		' all rendered by HtmlFormat.
		Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
		html.Title = "Shader parameter"
		html.Description = "Represents a collection of Shader (shading material) values. Shaders are used during real-time and render-time display of geometry. " & _
			 "The Grasshopper shader is based on the Rhino basic material which supports a number of settings most of which can be viewed real-time in the viewport. <BR><BR>" & Environment.NewLine & _
			 "In addition, Grasshopper shaders can also reference RDK materials, which can contain procedural and bitmap textures and nested sub-shaders. " & _
			 "Note however that all advanced RDK shaders are downgraded to Rhino basic materials during OpenGL drawing. If you do not have the RDK installed (or if you have an old version), the RDK menu option will be disabled. <BR> <BR>" & Environment.NewLine & _
			 Environment.NewLine & "Colour channels:" & Environment.NewLine & _
			 "<DL>" & Environment.NewLine & _
			 "<DT>Diffuse<dd>The Diffuse channel represents the basic colour. This channel is lighting dependent." & Environment.NewLine & _
			 "<DT>Emission<dd>The Emission channel colour is added to the Diffuse channel colour independent of lighting schemes. It can be used to make objects 'glow in the dark'." & Environment.NewLine & _
			 "<DT>Specular<dd>The Specular channel controls the colour of the highlight. Specular colour is blended with the light colour." & Environment.NewLine & _
			 "<DT>Ambient<dd>The Ambient channel is very similar to Emission, but it is not visible in OpenGL viewports." & Environment.NewLine & _
			 "<DT>Reflection<dd>The Reflection channel affects the colour of reflected objects. This channel has no visible effect on OpenGL viewports." & Environment.NewLine & _
			 "<DT>Transparent<dd>The Transparent channel affects the colour of refracted objects. This channel has no visible effect on OpenGL viewports." & Environment.NewLine & _
			 "</DL><BR>" & Environment.NewLine & _
			 "Value channels:" & Environment.NewLine & _
			 "<DL>" & Environment.NewLine & _
			 "<DT>IOR<dd>The IOR value of a shader represents the Index-Of-Refraction. This property has no visual effect on OpenGL viewports." & Environment.NewLine & _
			 "<DT>Name<dd>The Name value is an optional field which contains a human-friendly textual name for this shader." & Environment.NewLine & _
			 "<DT>Shine<dd>The Shine controls the size of the highlight. A low shine results in a crisp highlight and a high shine results in a smooth (and visually large) highlight. Zero results in no highlight." & Environment.NewLine & _
			 "<DT>Reflectivity<dd>Reflectivity controls the amount of reflection. This channel has no visible effect on OpenGL viewports." & Environment.NewLine & _
			 "<DT>Transparency<dd>Transparency controls how solid the object appears (inverse opacity)." & Environment.NewLine & _
			 "</DL><BR>" & Environment.NewLine & _
			 "Image channels:" & Environment.NewLine & _
			 "<DL>" & Environment.NewLine & _
			 "<DT>Texture<dd>When specified, the Texture channel overrides the Diffuse channel." & Environment.NewLine & _
			 "<DT>Bump<dd>The Bump channel permutates the normal vectors of a surface in order to give the illusion of relief." & Environment.NewLine & _
			 "<DT>Transparency<dd>When specified, the Transparency channel controls local opacity." & Environment.NewLine & _
			 "<DT>Emap<dd>When specified, the Emap channel mimics environmental reflection." & Environment.NewLine & _
			 "</DL>"
		html.ContactURI = "https://discourse.teltera.com/"

		html.AddRemark("At this point it is not possible to set custom Texture channels on Grasshopper shaders.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

		Return html.HtmlFormat()

	End Function

#End Region

#Region "GUID binding"

	Public Overrides ReadOnly Property ComponentGuid() As System.Guid
		Get
			Return New Guid("{288CFE66-F3DC-4c9a-BB96-EF81F47FE724}")
		End Get
	End Property

#End Region

End Class
End Namespace
