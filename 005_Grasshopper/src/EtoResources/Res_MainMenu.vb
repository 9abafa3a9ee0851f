' Loads the main-menu images that are embedded in this assembly and returns them as Eto bitmaps.
' Each read-only property passes a fixed resource file name to ResourceBitmap. That helper adds
' the "Grasshopper." prefix, opens the embedded stream and builds a new Bitmap from it. Nothing is
' cached or shared between calls, so every property read decodes the image again and returns a
' separate object. ResourceIcon and ResourceString use the same lookup to produce an Eto Icon or a
' UTF-8 string instead of a Bitmap.
Option Strict On

Imports System.Reflection
Imports System.IO
Imports Eto.Drawing

Namespace Grasshopper.EtoResources
''' <summary>
''' Has only Shared members, so callers reach every image through the class name without creating an
''' instance. Because the class is Friend, the images are visible only inside this assembly.
''' </summary>
Friend Class Res_MainMenu


    ''' <summary>
    ''' Shared by every property below: it turns a bare file name into the full manifest name, opens
    ''' that resource on this class's own assembly and wraps the stream in a Bitmap. A property that
    ''' passes a name with no matching embedded resource cannot get an image.
    ''' </summary>
    Private Shared Function ResourceBitmap(name As String) As Bitmap
        ' The bare name is combined with a fixed dotted prefix to form the manifest name. For
        ' example, "About_20x20.png" becomes "Grasshopper.About_20x20.png", and the resource must
        ' be embedded under exactly that name.
        name = $"Grasshopper.{name}"
        ' Searching GetType(Res_MainMenu).Assembly ties the lookup to the assembly that compiles
        ' this class, not to the caller's assembly. Manifest name matching is case-sensitive. For
        ' an unknown name, GetManifestResourceStream returns Nothing instead of throwing.
        Dim stream As Stream = GetType(Res_MainMenu).Assembly.GetManifestResourceStream(name)
        ' The Eto Bitmap constructor decodes the image data from the stream. Each call therefore
        ' creates a fresh Bitmap that belongs to whoever asked for it.
        Return New Bitmap(stream)
    End Function

    ''' <summary>
    ''' Uses the same prefix and lookup as ResourceBitmap but builds an Eto Icon from the stream. A
    ''' resource read this way must be stored in a format that the Icon constructor accepts.
    ''' </summary>
    Private Shared Function ResourceIcon(name As String) As Icon
        name = $"Grasshopper.{name}"
        Dim stream As Stream = GetType(Res_MainMenu).Assembly.GetManifestResourceStream(name)
        Return New Icon(stream)
    End Function

    ''' <summary>
    ''' Returns the whole content of an embedded text resource as one string. The lookup rules are
    ''' the same as for the image helpers, including the "Grasshopper." prefix.
    ''' </summary>
    Private Shared Function ResourceString(name As String) As String
        name = $"Grasshopper.{name}"
        Dim stream As Stream = GetType(Res_MainMenu).Assembly.GetManifestResourceStream(name)
        ' The stream is decoded as UTF-8, so the resource must be saved in that encoding. The
        ' Using block disposes the reader, and with it the stream it wraps, even though the Return
        ' runs inside the block.
        Using reader As StreamReader = New StreamReader(stream, System.Text.Encoding.UTF8)
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Every getter in this class follows this pattern. It calls ResourceBitmap on each read with
    ''' no backing field, so reading the property twice gives two distinct Bitmap objects. A caller
    ''' that shows the same image in several places can keep one result rather than decode the file
    ''' again.
    ''' </summary>
    Friend Shared ReadOnly Property About_20x20 As Bitmap
        Get
            Return ResourceBitmap("About_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' Apart from RibbonLayout_20x20, each property name equals its resource file name without
    ''' ".png". To add an image, embed the file and add a getter with the same name.
    ''' </summary>
    Friend Shared ReadOnly Property Arrange_MoveDown_16x16 As Bitmap
        Get
            Return ResourceBitmap("Arrange_MoveDown_16x16.png")
        End Get
    End Property
    ''' <summary>
    ''' The 16x16 and 20x20 variants of one action are separate embedded files. Choosing the
    ''' property chooses the file, and no image is scaled from another.
    ''' </summary>
    Friend Shared ReadOnly Property Arrange_MoveDown_20x20 As Bitmap
        Get
            Return ResourceBitmap("Arrange_MoveDown_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Arrange_MoveToBottom_16x16 As Bitmap
        Get
            Return ResourceBitmap("Arrange_MoveToBottom_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Arrange_MoveToBottom_20x20 As Bitmap
        Get
            Return ResourceBitmap("Arrange_MoveToBottom_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Arrange_MoveToTop_16x16 As Bitmap
        Get
            Return ResourceBitmap("Arrange_MoveToTop_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Arrange_MoveToTop_20x20 As Bitmap
        Get
            Return ResourceBitmap("Arrange_MoveToTop_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Arrange_MoveUp_16x16 As Bitmap
        Get
            Return ResourceBitmap("Arrange_MoveUp_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Arrange_MoveUp_20x20 As Bitmap
        Get
            Return ResourceBitmap("Arrange_MoveUp_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' The enabled and disabled states are two independent resources. A caller showing one state or
    ''' the other must read whichever property matches the current setting.
    ''' </summary>
    Friend Shared ReadOnly Property Autosave_Disabled_16x16 As Bitmap
        Get
            Return ResourceBitmap("Autosave_Disabled_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Autosave_Enabled_16x16 As Bitmap
        Get
            Return ResourceBitmap("Autosave_Enabled_16x16.png")
        End Get
    End Property
    ''' <summary>
    ''' Like every getter here, this one opens and decodes its file only when the property is read.
    ''' A resource that is not embedded can therefore go unnoticed until the getter is actually
    ''' used.
    ''' </summary>
    Friend Shared ReadOnly Property Bake_20x20 As Bitmap
        Get
            Return ResourceBitmap("Bake_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property CanvasRadialMenu_20x20 As Bitmap
        Get
            Return ResourceBitmap("CanvasRadialMenu_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property CanvasRedraw_20x20 As Bitmap
        Get
            Return ResourceBitmap("CanvasRedraw_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property CanvasToolbar_20x20 As Bitmap
        Get
            Return ResourceBitmap("CanvasToolbar_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Cluster_20x20 As Bitmap
        Get
            Return ResourceBitmap("Cluster_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ComponentCascadeMenus_20x20 As Bitmap
        Get
            Return ResourceBitmap("ComponentCascadeMenus_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ComponentTabs_20x20 As Bitmap
        Get
            Return ResourceBitmap("ComponentTabs_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Component_Icons_20x20 As Bitmap
        Get
            Return ResourceBitmap("Component_Icons_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Copy_20x20 As Bitmap
        Get
            Return ResourceBitmap("Copy_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Cut_20x20 As Bitmap
        Get
            Return ResourceBitmap("Cut_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property DataViewer_20x20 As Bitmap
        Get
            Return ResourceBitmap("DataViewer_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property DeleteState_20x20 As Bitmap
        Get
            Return ResourceBitmap("DeleteState_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Delete_20x20 As Bitmap
        Get
            Return ResourceBitmap("Delete_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property DiscardCluster_20x20 As Bitmap
        Get
            Return ResourceBitmap("DiscardCluster_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Display_Gumballs_20x20 As Bitmap
        Get
            Return ResourceBitmap("Display_Gumballs_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ExportHighResolution_20x20 As Bitmap
        Get
            Return ResourceBitmap("ExportHighResolution_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ExportQuickImage_20x20 As Bitmap
        Get
            Return ResourceBitmap("ExportQuickImage_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ExposureSeparators_20x20 As Bitmap
        Get
            Return ResourceBitmap("ExposureSeparators_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Fancy_Wires_20x20 As Bitmap
        Get
            Return ResourceBitmap("Fancy_Wires_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Find_20x20 As Bitmap
        Get
            Return ResourceBitmap("Find_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' The four Focus_* properties form a set of corner variants, each loaded from its own
    ''' 16x16-named file.
    ''' </summary>
    Friend Shared ReadOnly Property Focus_LowerLeft_16x16 As Bitmap
        Get
            Return ResourceBitmap("Focus_LowerLeft_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Focus_LowerRight_16x16 As Bitmap
        Get
            Return ResourceBitmap("Focus_LowerRight_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Focus_UpperLeft_16x16 As Bitmap
        Get
            Return ResourceBitmap("Focus_UpperLeft_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Focus_UpperRight_16x16 As Bitmap
        Get
            Return ResourceBitmap("Focus_UpperRight_16x16.png")
        End Get
    End Property
    ''' <summary>
    ''' The four GHA*_20x20 properties follow the same one-file-per-property rule as the rest of the
    ''' class.
    ''' </summary>
    Friend Shared ReadOnly Property GHADefaultLoading_20x20 As Bitmap
        Get
            Return ResourceBitmap("GHADefaultLoading_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property GHALoadingOptions_20x20 As Bitmap
        Get
            Return ResourceBitmap("GHALoadingOptions_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property GHAMemoryLoading_20x20 As Bitmap
        Get
            Return ResourceBitmap("GHAMemoryLoading_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property GHAPluginLoading_20x20 As Bitmap
        Get
            Return ResourceBitmap("GHAPluginLoading_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Group_20x20 As Bitmap
        Get
            Return ResourceBitmap("Group_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property MeshWireDisplay_20x20 As Bitmap
        Get
            Return ResourceBitmap("MeshWireDisplay_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' The three MultiLineEditor_* images carry a 24x24 suffix, unlike the 16x16 and 20x20 names
    ''' elsewhere in this class. Each one is still a separate embedded file.
    ''' </summary>
    Friend Shared ReadOnly Property MultiLineEditor_BlankInfo_24x24 As Bitmap
        Get
            Return ResourceBitmap("MultiLineEditor_BlankInfo_24x24.png")
        End Get
    End Property
    Friend Shared ReadOnly Property MultiLineEditor_LineInfo_24x24 As Bitmap
        Get
            Return ResourceBitmap("MultiLineEditor_LineInfo_24x24.png")
        End Get
    End Property
    Friend Shared ReadOnly Property MultiLineEditor_PathInfo_24x24 As Bitmap
        Get
            Return ResourceBitmap("MultiLineEditor_PathInfo_24x24.png")
        End Get
    End Property
    Friend Shared ReadOnly Property NamedView_20x20 As Bitmap
        Get
            Return ResourceBitmap("NamedView_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property NewFile_20x20 As Bitmap
        Get
            Return ResourceBitmap("NewFile_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property NoPreview_20x20 As Bitmap
        Get
            Return ResourceBitmap("NoPreview_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' Off, On and Toggle are three separate files for each object setting. A caller picks
    ''' whichever property matches the state it wants to show.
    ''' </summary>
    Friend Shared ReadOnly Property Object_Enabled_Off_20x20 As Bitmap
        Get
            Return ResourceBitmap("Object_Enabled_Off_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Object_Enabled_On_20x20 As Bitmap
        Get
            Return ResourceBitmap("Object_Enabled_On_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Object_Enabled_Toggle_20x20 As Bitmap
        Get
            Return ResourceBitmap("Object_Enabled_Toggle_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Object_Preview_Off_20x20 As Bitmap
        Get
            Return ResourceBitmap("Object_Preview_Off_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Object_Preview_On_20x20 As Bitmap
        Get
            Return ResourceBitmap("Object_Preview_On_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Object_Preview_Toggle_20x20 As Bitmap
        Get
            Return ResourceBitmap("Object_Preview_Toggle_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' Only Off and On files exist for UseTasks, so no Toggle property is provided for it.
    ''' </summary>
    Friend Shared ReadOnly Property Object_UseTasks_Off_20x20 As Bitmap
        Get
            Return ResourceBitmap("Object_UseTasks_Off_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Object_UseTasks_On_20x20 As Bitmap
        Get
            Return ResourceBitmap("Object_UseTasks_On_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property OpenGL_Sprites_20x20 As Bitmap
        Get
            Return ResourceBitmap("OpenGL_Sprites_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Open_20x20 As Bitmap
        Get
            Return ResourceBitmap("Open_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property PasteInCenter_20x20 As Bitmap
        Get
            Return ResourceBitmap("PasteInCenter_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property PasteInPlace_20x20 As Bitmap
        Get
            Return ResourceBitmap("PasteInPlace_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Paste_20x20 As Bitmap
        Get
            Return ResourceBitmap("Paste_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property PlanePreviewRadius_20x20 As Bitmap
        Get
            Return ResourceBitmap("PlanePreviewRadius_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' The three PointStyle* properties are siblings, each loaded independently on every read.
    ''' </summary>
    Friend Shared ReadOnly Property PointStyleControlPoint_20x20 As Bitmap
        Get
            Return ResourceBitmap("PointStyleControlPoint_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property PointStyleSimplePoint_20x20 As Bitmap
        Get
            Return ResourceBitmap("PointStyleSimplePoint_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property PointStyleX_20x20 As Bitmap
        Get
            Return ResourceBitmap("PointStyleX_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property PreviewSettings_20x20 As Bitmap
        Get
            Return ResourceBitmap("PreviewSettings_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property RCP_20x20 As Bitmap
        Get
            Return ResourceBitmap("RCP_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' Redo and Undo each come in a 16x16 and a 20x20 file, so each action has two properties.
    ''' </summary>
    Friend Shared ReadOnly Property Redo_16x16 As Bitmap
        Get
            Return ResourceBitmap("Redo_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Redo_20x20 As Bitmap
        Get
            Return ResourceBitmap("Redo_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ResetCanvas_20x20 As Bitmap
        Get
            Return ResourceBitmap("ResetCanvas_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' Here the resource name does not follow the property name. The getter reads
    ''' "RibbonLayout_20x20_MainMenu.png", which becomes
    ''' "Grasshopper.RibbonLayout_20x20_MainMenu.png". Renaming the property does not change the
    ''' file, and renaming the embedded file means editing this string.
    ''' </summary>
    Friend Shared ReadOnly Property RibbonLayout_20x20 As Bitmap
        Get
            Return ResourceBitmap("RibbonLayout_20x20_MainMenu.png")
        End Get
    End Property
    Friend Shared ReadOnly Property RunSolution_20x20 As Bitmap
        Get
            Return ResourceBitmap("RunSolution_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' SaveAs_20x20 and Save_20x20 are separate resources even though their names share a stem.
    ''' </summary>
    Friend Shared ReadOnly Property SaveAs_20x20 As Bitmap
        Get
            Return ResourceBitmap("SaveAs_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Save_20x20 As Bitmap
        Get
            Return ResourceBitmap("Save_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property SelectedOnlyPreview_20x20 As Bitmap
        Get
            Return ResourceBitmap("SelectedOnlyPreview_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ShadedPreview_20x20 As Bitmap
        Get
            Return ResourceBitmap("ShadedPreview_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ShowAllComponents_20x20 As Bitmap
        Get
            Return ResourceBitmap("ShowAllComponents_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ShowFullName_20x20 As Bitmap
        Get
            Return ResourceBitmap("ShowFullName_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ShowObscure_20x20 As Bitmap
        Get
            Return ResourceBitmap("ShowObscure_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property SketchInteraction_20x20 As Bitmap
        Get
            Return ResourceBitmap("SketchInteraction_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property SolutionState_20x20 As Bitmap
        Get
            Return ResourceBitmap("SolutionState_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property SpecialFolder_20x20 As Bitmap
        Get
            Return ResourceBitmap("SpecialFolder_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property TooltipWiggle_20x20 As Bitmap
        Get
            Return ResourceBitmap("TooltipWiggle_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' Undo_16x16 pairs with Redo_16x16, and Undo_20x20 pairs with Redo_20x20.
    ''' </summary>
    Friend Shared ReadOnly Property Undo_16x16 As Bitmap
        Get
            Return ResourceBitmap("Undo_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Undo_20x20 As Bitmap
        Get
            Return ResourceBitmap("Undo_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Ungroup_20x20 As Bitmap
        Get
            Return ResourceBitmap("Ungroup_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' UserObject_16x16 comes only in the 16x16 name, so no 20x20 property exists for it.
    ''' </summary>
    Friend Shared ReadOnly Property UserObject_16x16 As Bitmap
        Get
            Return ResourceBitmap("UserObject_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property VersionHistory_20x20 As Bitmap
        Get
            Return ResourceBitmap("VersionHistory_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Weblink_20x20 As Bitmap
        Get
            Return ResourceBitmap("Weblink_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property Widgets_20x20 As Bitmap
        Get
            Return ResourceBitmap("Widgets_20x20.png")
        End Get
    End Property
    Friend Shared ReadOnly Property WireframePreview_20x20 As Bitmap
        Get
            Return ResourceBitmap("WireframePreview_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' The two Zoom*_16x16 properties and ZoomOnPreview_20x20 use different size suffixes, so each
    ''' maps to its own file name.
    ''' </summary>
    Friend Shared ReadOnly Property ZoomDocument_16x16 As Bitmap
        Get
            Return ResourceBitmap("ZoomDocument_16x16.png")
        End Get
    End Property
    Friend Shared ReadOnly Property ZoomOnPreview_20x20 As Bitmap
        Get
            Return ResourceBitmap("ZoomOnPreview_20x20.png")
        End Get
    End Property
    ''' <summary>
    ''' Last property in the list, built the same way as the others. The getters are listed
    ''' alphabetically by property name, so a new entry can go in order.
    ''' </summary>
    Friend Shared ReadOnly Property ZoomSelected_16x16 As Bitmap
        Get
            Return ResourceBitmap("ZoomSelected_16x16.png")
        End Get
    End Property
End Class
End Namespace
