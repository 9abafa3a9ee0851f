' Shared constants for placing the Rhino components and parameters into categories and
' subcategories, with work-in-progress items set to hidden exposure. Several names share one
' value: render, scene and materials all map to "Render", and the object groups all map to
' "Objects". IconWidth and IconHeight are mutable fields, not constants.
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros
	Friend Module ModuleOptions
		Friend Const WipExposure As GH_Exposure = GH_Exposure.hidden
		Friend Const ParamsCategory As String = "Params"
		Friend Const ComponentsCategory As String = "Rhino"
		Friend Const ContentSubcategory As String = "Content"
		Friend Const DraftingSubcategory As String = "Drafting"
		Friend Const ModelSubcategory As String = "Model"
		Friend Const RenderSubcategory As String = "Render"
		Friend Const SceneSubcategory As String = "Render"
		Friend Const MaterialsSubcategory As String = "Render"
		Friend Const ViewportsSubcategory As String = "Viewports"
		Friend Const ObjectsSubcategory As String = "Objects"
		Friend Const ObjectDisplayAttributes As String = "Objects"
		Friend Const ObjectDraftingAttributes As String = "Objects"
		Friend Const ObjectRenderAttributes As String = "Objects"
		Friend Const ObjectVisibilityAttributes As String = "Objects"
		Friend IconWidth As Integer = 24
		Friend IconHeight As Integer = 24
	End Module
End Namespace
