' Supplies the editor's interface images as Eto.Drawing objects built from resources embedded in
' the assembly that defines Res_GUI. Each Shared property passes a fixed file name to a private
' helper. The helper prefixes "Grasshopper.", opens the manifest resource stream, and wraps it in
' a Bitmap, or in an Icon for the single .ico entry. Nothing is cached, so every property read
' opens the stream again and returns a separate object. A caller that reads a property inside a
' repaint pays that cost on each read. The class holds no fields, so properties may be read in any
' order, and no setup call is needed first.
Option Explicit Off

Imports Eto.Drawing

Namespace Grasshopper.EtoResources
''' <summary>
''' Only Shared members and no fields are declared here, so there is no instance state to set up
''' before a property can be read.
''' </summary>
Public Class Res_GUI

  ''' <summary>
  ''' Builds the manifest resource name by prefixing the file name; for example "Locked_20x20.png"
  ''' becomes "Grasshopper.Locked_20x20.png". The lookup matches the whole manifest name, so an
  ''' embedded image that is renamed or moved must still produce this exact string.
  ''' GetManifestResourceStream returns Nothing when no resource has that name.
  ''' </summary>
  Private Shared Function ResourceBitmap(name As String) As Bitmap
    ' Reassigning the parameter only changes the local copy, because VB passes it ByVal by
    ' default, so the caller's string is untouched.
    name = String.Format("Grasshopper.{0}", name)
    ' GetType(Res_GUI).Assembly fixes the search to the assembly that defines this class, not the
    ' calling or entry assembly, so the result does not depend on who calls.
    Dim stream = GetType(Res_GUI).Assembly.GetManifestResourceStream(name)
    ' Each call constructs a new Bitmap, so two reads of the same property give two distinct
    ' objects that are not equal by reference.
    Return New Bitmap(stream)
  End Function

  ''' <summary>
  ''' Uses the same name mapping as ResourceBitmap but wraps the stream in an Eto Icon; in this
  ''' class only GrasshopperRemotePanel_16x16 goes through it.
  ''' </summary>
  Private Shared Function ResourceIcon(name As String) As Icon
    name = String.Format("Grasshopper.{0}", name)
    Dim stream = GetType(Res_GUI).Assembly.GetManifestResourceStream(name)
    Return New Icon(stream)
  End Function

  ''' <summary>
  ''' Reads a text resource through the same name mapping and returns its whole content as one
  ''' string; an empty resource yields an empty string.
  ''' </summary>
  Private Shared Function ResourceString(name As String) As String
    name = String.Format("Grasshopper.{0}", name)
    Dim stream = GetType(Res_GUI).Assembly.GetManifestResourceStream(name)
    ' This StreamReader overload still detects byte order marks, so a leading UTF-8 BOM is skipped
    ' rather than returned as a character; the Using block disposes the reader, and with it the
    ' underlying stream.
    Using reader As New IO.StreamReader(stream, System.Text.Encoding.UTF8)
      ' Returning from inside the Using block still runs the disposal after ReadToEnd has produced
      ' the string.
      Return reader.ReadToEnd
    End Using
  End Function

  ''' <summary>
  ''' Size suffixes such as _20x20 exist only in the resource file name; nothing here checks or
  ''' resizes the image, so the returned size is whatever the embedded file holds.
  ''' </summary>
  Friend Shared ReadOnly Property Alpha_Background_20x20() As Bitmap
    Get
      Return ResourceBitmap("Alpha_Background_20x20.png")
    End Get
  End Property


  ''' <summary>
  ''' Entries without a size suffix follow the same path; the string passed must match the embedded
  ''' file name exactly, extension included.
  ''' </summary>
  Friend Shared ReadOnly Property AutosaveWarning() As Bitmap
    Get
      Return ResourceBitmap("AutosaveWarning.png")
    End Get
  End Property

  ''' <summary>
  ''' The 20x20 and 24x24 dimension images are separate resources with no scaling fallback between
  ''' them, so the caller picks the size by choosing the property.
  ''' </summary>
  Friend Shared ReadOnly Property Bitmap_Dimensions_20x20() As Bitmap
    Get
      Return ResourceBitmap("Bitmap_Dimensions_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Bitmap_Dimensions_24x24() As Bitmap
    Get
      Return ResourceBitmap("Bitmap_Dimensions_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property BloodDrip_48x24() As Bitmap
    Get
      Return ResourceBitmap("BloodDrip_48x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property BoldFont_20x20() As Bitmap
    Get
      Return ResourceBitmap("BoldFont_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property CloseHelp_16x16() As Bitmap
    Get
      Return ResourceBitmap("CloseHelp_16x16.png")
    End Get
  End Property


  ''' <summary>
  ''' The plain and _Active close images are read independently; showing a state change means
  ''' reading the other property, which builds another new Bitmap.
  ''' </summary>
  Friend Shared ReadOnly Property Close_Toolbar_20x20() As Bitmap
    Get
      Return ResourceBitmap("Close_Toolbar_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Close_Toolbar_Active_20x20() As Bitmap
    Get
      Return ResourceBitmap("Close_Toolbar_Active_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ClusterInstances_20x20() As Bitmap
    Get
      Return ResourceBitmap("ClusterInstances_20x20.png")
    End Get
  End Property

  ''' <summary>
  ''' Collapse and Expand each come in 10x10 and 7x7 files, and Collapsed/Expanded in 11x11; each
  ''' size is its own embedded file.
  ''' </summary>
  Friend Shared ReadOnly Property Collapse_10x10() As Bitmap
    Get
      Return ResourceBitmap("Collapse_10x10.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Collapse_7x7() As Bitmap
    Get
      Return ResourceBitmap("Collapse_7x7.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Collapsed_11x11() As Bitmap
    Get
      Return ResourceBitmap("Collapsed_11x11.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ColourWheel() As Bitmap
    Get
      Return ResourceBitmap("ColourWheel.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ColourWheel_NonNoise() As Bitmap
    Get
      Return ResourceBitmap("ColourWheel_NonNoise.png")
    End Get
  End Property

  ''' <summary>
  ''' The HSV, RGB and SRC colour-mode images share one naming pattern; only the middle token
  ''' differs in the resource name.
  ''' </summary>
  Friend Shared ReadOnly Property Colour_Mode_HSV_20x20() As Bitmap
    Get
      Return ResourceBitmap("Colour_Mode_HSV_20x20.png")
    End Get
  End Property


  Friend Shared ReadOnly Property Colour_Mode_RGB_20x20() As Bitmap
    Get
      Return ResourceBitmap("Colour_Mode_RGB_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Colour_Mode_SRC_20x20() As Bitmap
    Get
      Return ResourceBitmap("Colour_Mode_SRC_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property CroppingFrame_24x24() As Bitmap
    Get
      Return ResourceBitmap("CroppingFrame_24x24.png")
    End Get
  End Property


  ''' <summary>
  ''' The data recorder has four images, Clear and Record, each in Active and Inactive form; which
  ''' one to show is decided by the caller.
  ''' </summary>
  Friend Shared ReadOnly Property DataRecorder_ClearActive() As Bitmap
    Get
      Return ResourceBitmap("DataRecorder_ClearActive.png")
    End Get
  End Property

  Friend Shared ReadOnly Property DataRecorder_ClearInactive() As Bitmap
    Get
      Return ResourceBitmap("DataRecorder_ClearInactive.png")
    End Get
  End Property

  Friend Shared ReadOnly Property DataRecorder_RecordActive() As Bitmap
    Get
      Return ResourceBitmap("DataRecorder_RecordActive.png")
    End Get
  End Property

  Friend Shared ReadOnly Property DataRecorder_RecordInactive() As Bitmap
    Get
      Return ResourceBitmap("DataRecorder_RecordInactive.png")
    End Get
  End Property

  Friend Shared ReadOnly Property DigitScrollTextInputInactive_16x16() As Bitmap
    Get
      Return ResourceBitmap("DigitScrollTextInputInactive_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property DigitScrollTextInput_16x16() As Bitmap
    Get
      Return ResourceBitmap("DigitScrollTextInput_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property DisplayVersion_24x24() As Bitmap
    Get
      Return ResourceBitmap("DisplayVersion_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Doc_Aborted_48x48() As Bitmap
    Get
      Return ResourceBitmap("Doc_Aborted_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property DragWindow_20x20() As Bitmap
    Get
      Return ResourceBitmap("DragWindow_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property DropDown_11x11() As Bitmap
    Get
      Return ResourceBitmap("DropDown_11x11.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Expand_10x10() As Bitmap
    Get
      Return ResourceBitmap("Expand_10x10.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Expand_7x7() As Bitmap
    Get
      Return ResourceBitmap("Expand_7x7.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Expanded_11x11() As Bitmap
    Get
      Return ResourceBitmap("Expanded_11x11.png")
    End Get
  End Property

  ''' <summary>
  ''' In the filter pairs the Inactive token sits before the size suffix, e.g.
  ''' "Filter_BrepInactive_20x20.png" beside "Filter_Brep_20x20.png", so both spellings must match
  ''' the embedded files.
  ''' </summary>
  Friend Shared ReadOnly Property Filter_BrepInactive_20x20() As Bitmap
    Get
      Return ResourceBitmap("Filter_BrepInactive_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Filter_Brep_20x20() As Bitmap
    Get
      Return ResourceBitmap("Filter_Brep_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Filter_CurveInactive_20x20() As Bitmap
    Get
      Return ResourceBitmap("Filter_CurveInactive_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Filter_Curve_20x20() As Bitmap
    Get
      Return ResourceBitmap("Filter_Curve_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Filter_MeshInactive_20x20() As Bitmap
    Get
      Return ResourceBitmap("Filter_MeshInactive_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Filter_Mesh_20x20() As Bitmap
    Get
      Return ResourceBitmap("Filter_Mesh_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Filter_PointInactive_20x20() As Bitmap
    Get
      Return ResourceBitmap("Filter_PointInactive_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Filter_Point_20x20() As Bitmap
    Get
      Return ResourceBitmap("Filter_Point_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property FocusFrame_24x24() As Bitmap
    Get
      Return ResourceBitmap("FocusFrame_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ForgetSettings_24x24() As Bitmap
    Get
      Return ResourceBitmap("ForgetSettings_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property FormattingSettings_24x24() As Bitmap
    Get
      Return ResourceBitmap("FormattingSettings_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Generic_Library_24x24() As Bitmap
    Get
      Return ResourceBitmap("Generic_Library_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Generic_OpenFile_24x24() As Bitmap
    Get
      Return ResourceBitmap("Generic_OpenFile_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Generic_Variations_24x24() As Bitmap
    Get
      Return ResourceBitmap("Generic_Variations_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property GracehopperBug() As Bitmap
    Get
      Return ResourceBitmap("GracehopperBug.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Gradient_AddGrip_16x16() As Bitmap
    Get
      Return ResourceBitmap("Gradient_AddGrip_16x16.png")
    End Get
  End Property

  ''' <summary>
  ''' Returns an Icon built from the .ico file, while the next property reads a .png with the same
  ''' base name as a Bitmap; the two are separate resources.
  ''' </summary>
  Friend Shared ReadOnly Property GrasshopperRemotePanel_16x16() As Icon
    Get
      Return ResourceIcon("GrasshopperRemotePanel_16x16.ico")
    End Get
  End Property

  ''' <summary>
  ''' Here the property name ends in _png but the resource passed is
  ''' "GrasshopperRemotePanel_16x16.png", so renaming the property does not change which file is
  ''' loaded.
  ''' </summary>
  Friend Shared ReadOnly Property GrasshopperRemotePanel_16x16_png() As Bitmap
    Get
      Return ResourceBitmap("GrasshopperRemotePanel_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Grip_16x16() As Bitmap
    Get
      Return ResourceBitmap("Grip_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Grip_7x16() As Bitmap
    Get
      Return ResourceBitmap("Grip_7x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property IconMarker_72x72() As Bitmap
    Get
      Return ResourceBitmap("IconMarker_72x72.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ItalicFont_16x16() As Bitmap
    Get
      Return ResourceBitmap("ItalicFont_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ItalicFont_20x20() As Bitmap
    Get
      Return ResourceBitmap("ItalicFont_20x20.png")
    End Get
  End Property

  ''' <summary>
  ''' The string passed is the only link to the embedded file, so the property name and the resource
  ''' name can be changed independently.
  ''' </summary>
  Friend Shared ReadOnly Property KurtGodelLightCone() As Bitmap
    Get
      Return ResourceBitmap("KurtGodelLightCone.png")
    End Get
  End Property

  ''' <summary>
  ''' This is the one member here declared Public rather than Friend; since the class is Public, it
  ''' is the only image in this class reachable from other assemblies.
  ''' </summary>
  Public Shared ReadOnly Property LayoutDeleteActive_20x20() As Bitmap
    Get
      Return ResourceBitmap("LayoutDeleteActive_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property LayoutDeleteInactive_20x20() As Bitmap
    Get
      Return ResourceBitmap("LayoutDeleteInactive_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property LayoutEditActive_20x20() As Bitmap
    Get
      Return ResourceBitmap("LayoutEditActive_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property LayoutEditInactive_20x20() As Bitmap
    Get
      Return ResourceBitmap("LayoutEditInactive_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property LayoutInvisible_20x20() As Bitmap
    Get
      Return ResourceBitmap("LayoutInvisible_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property LayoutVisible_20x20() As Bitmap
    Get
      Return ResourceBitmap("LayoutVisible_20x20.png")
    End Get
  End Property

  ''' <summary>
  ''' Locked comes in 20x20 and 40x40, but Unlocked further down comes only in 20x20, so a caller
  ''' toggling at 40x40 has no matching unlocked image in this class.
  ''' </summary>
  Friend Shared ReadOnly Property Locked_20x20() As Bitmap
    Get
      Return ResourceBitmap("Locked_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Locked_40x40() As Bitmap
    Get
      Return ResourceBitmap("Locked_40x40.png")
    End Get
  End Property


  Friend Shared ReadOnly Property Mapping_Operator_14x15() As Bitmap
    Get
      Return ResourceBitmap("Mapping_Operator_14x15.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Margin_Horizontal_24x24() As Bitmap
    Get
      Return ResourceBitmap("Margin_Horizontal_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Margin_Vertical_24x24() As Bitmap
    Get
      Return ResourceBitmap("Margin_Vertical_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property MenuShortCutConflict_16x16() As Bitmap
    Get
      Return ResourceBitmap("MenuShortCutConflict_16x16.png")
    End Get
  End Property

  ''' <summary>
  ''' The numeric arrows come as Up/Down in Black and Grey, four files, chosen by the caller from
  ''' direction and colour.
  ''' </summary>
  Friend Shared ReadOnly Property NumArrow_Down_Black() As Bitmap
    Get
      Return ResourceBitmap("NumArrow_Down_Black.png")
    End Get
  End Property

  Friend Shared ReadOnly Property NumArrow_Down_Grey() As Bitmap
    Get
      Return ResourceBitmap("NumArrow_Down_Grey.png")
    End Get
  End Property

  Friend Shared ReadOnly Property NumArrow_Up_Black() As Bitmap
    Get
      Return ResourceBitmap("NumArrow_Up_Black.png")
    End Get
  End Property

  Friend Shared ReadOnly Property NumArrow_Up_Grey() As Bitmap
    Get
      Return ResourceBitmap("NumArrow_Up_Grey.png")
    End Get
  End Property

  ''' <summary>
  ''' The four NumericScroll images cover none, up only, down only, and both, so a caller maps two
  ''' booleans to one of these four properties.
  ''' </summary>
  Friend Shared ReadOnly Property NumericScroll_Down() As Bitmap
    Get
      Return ResourceBitmap("NumericScroll_Down.png")
    End Get
  End Property

  Friend Shared ReadOnly Property NumericScroll_None() As Bitmap
    Get
      Return ResourceBitmap("NumericScroll_None.png")
    End Get
  End Property

  Friend Shared ReadOnly Property NumericScroll_Up() As Bitmap
    Get
      Return ResourceBitmap("NumericScroll_Up.png")
    End Get
  End Property

  Friend Shared ReadOnly Property NumericScroll_Up_Down() As Bitmap
    Get
      Return ResourceBitmap("NumericScroll_Up_Down.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ObjectMarker_96x96() As Bitmap
    Get
      Return ResourceBitmap("ObjectMarker_96x96.png")
    End Get
  End Property

  ''' <summary>
  ''' The _63x56 suffix is not square; as elsewhere, the suffix only names the file and is not
  ''' checked against the decoded image.
  ''' </summary>
  Friend Shared ReadOnly Property OpenCluster_Empty_63x56() As Bitmap
    Get
      Return ResourceBitmap("OpenCluster_Empty_63x56.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Open_Toolbar_Active_20x20() As Bitmap
    Get
      Return ResourceBitmap("Open_Toolbar_Active_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_AlignCenter_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_AlignCenter_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_AlignLeft_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_AlignLeft_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_AlignRight_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_AlignRight_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_DecreaseFont_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_DecreaseFont_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_DrawIndices_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_DrawIndices_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_DrawPaths_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_DrawPaths_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_IncreaseFont_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_IncreaseFont_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_MultiLine_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_MultiLine_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_PickColour_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_PickColour_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_PickFont_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_PickFont_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_SpecialCodes_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_SpecialCodes_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Panel_Wrap_24x24() As Bitmap
    Get
      Return ResourceBitmap("Panel_Wrap_24x24.png")
    End Get
  End Property

  ''' <summary>
  ''' The four pie chart resize images are keyed by corner token LL, LR, UL and UR in the file name.
  ''' </summary>
  Friend Shared ReadOnly Property PieChart_Resize_LL() As Bitmap
    Get
      Return ResourceBitmap("PieChart_Resize_LL.png")
    End Get
  End Property

  Friend Shared ReadOnly Property PieChart_Resize_LR() As Bitmap
    Get
      Return ResourceBitmap("PieChart_Resize_LR.png")
    End Get
  End Property

  Friend Shared ReadOnly Property PieChart_Resize_UL() As Bitmap
    Get
      Return ResourceBitmap("PieChart_Resize_UL.png")
    End Get
  End Property

  Friend Shared ReadOnly Property PieChart_Resize_UR() As Bitmap
    Get
      Return ResourceBitmap("PieChart_Resize_UR.png")
    End Get
  End Property

  ''' <summary>
  ''' Ten progress frames, 00 to 09, each with its own property and no indexed accessor; cycling
  ''' them means reading each property in turn, and every read builds a new Bitmap.
  ''' </summary>
  Friend Shared ReadOnly Property Progress_00_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_00_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_01_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_01_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_02_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_02_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_03_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_03_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_04_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_04_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_05_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_05_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_06_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_06_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_07_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_07_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_08_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_08_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Progress_09_24x24() As Bitmap
    Get
      Return ResourceBitmap("Progress_09_24x24.png")
    End Get
  End Property

  ''' <summary>
  ''' Five Prudery levels, Lowest, Low, Medium, High and Highest, are separate 24x24 resources.
  ''' </summary>
  Friend Shared ReadOnly Property Prudery_High_24x24() As Bitmap
    Get
      Return ResourceBitmap("Prudery_High_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Prudery_Highest_24x24() As Bitmap
    Get
      Return ResourceBitmap("Prudery_Highest_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Prudery_Low_24x24() As Bitmap
    Get
      Return ResourceBitmap("Prudery_Low_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Prudery_Lowest_24x24() As Bitmap
    Get
      Return ResourceBitmap("Prudery_Lowest_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Prudery_Medium_24x24() As Bitmap
    Get
      Return ResourceBitmap("Prudery_Medium_24x24.png")
    End Get
  End Property

  ''' <summary>
  ''' The ribbon layout images mix sizes: Insert and the plain RibbonLayout are 20x20, the rest
  ''' 24x24.
  ''' </summary>
  Friend Shared ReadOnly Property RibbonLayoutExposure_24x24() As Bitmap
    Get
      Return ResourceBitmap("RibbonLayoutExposure_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property RibbonLayoutInsert_20x20() As Bitmap
    Get
      Return ResourceBitmap("RibbonLayoutInsert_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property RibbonLayoutItem_24x24() As Bitmap
    Get
      Return ResourceBitmap("RibbonLayoutItem_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property RibbonLayoutItems_24x24() As Bitmap
    Get
      Return ResourceBitmap("RibbonLayoutItems_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property RibbonLayoutPanel_24x24() As Bitmap
    Get
      Return ResourceBitmap("RibbonLayoutPanel_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property RibbonLayoutTab_24x24() As Bitmap
    Get
      Return ResourceBitmap("RibbonLayoutTab_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property RibbonLayout_20x20() As Bitmap
    Get
      Return ResourceBitmap("RibbonLayout_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Scroll_12x12() As Bitmap
    Get
      Return ResourceBitmap("Scroll_12x12.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ShrinkScriptEditor_24x24() As Bitmap
    Get
      Return ResourceBitmap("ShrinkScriptEditor_24x24.png")
    End Get
  End Property

  ''' <summary>
  ''' The four slider images, Even, Float, Integer and Odd, share the 20x20 suffix and differ only
  ''' in the middle token.
  ''' </summary>
  Friend Shared ReadOnly Property Slider_Even_20x20() As Bitmap
    Get
      Return ResourceBitmap("Slider_Even_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Slider_Float_20x20() As Bitmap
    Get
      Return ResourceBitmap("Slider_Float_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Slider_Integer_20x20() As Bitmap
    Get
      Return ResourceBitmap("Slider_Integer_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Slider_Odd_20x20() As Bitmap
    Get
      Return ResourceBitmap("Slider_Odd_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property StripePattern_48x48() As Bitmap
    Get
      Return ResourceBitmap("StripePattern_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property TabMarker_96x96() As Bitmap
    Get
      Return ResourceBitmap("TabMarker_96x96.png")
    End Get
  End Property

  ''' <summary>
  ''' TimersBlocked has 16x16 and 24x24 files, but TimersFree only 16x16, so there is no 24x24 free
  ''' image here.
  ''' </summary>
  Friend Shared ReadOnly Property TimersBlocked_16x16() As Bitmap
    Get
      Return ResourceBitmap("TimersBlocked_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property TimersBlocked_24x24() As Bitmap
    Get
      Return ResourceBitmap("TimersBlocked_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property TimersFree_16x16() As Bitmap
    Get
      Return ResourceBitmap("TimersFree_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Unlocked_20x20() As Bitmap
    Get
      Return ResourceBitmap("Unlocked_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property ViewportFrame_24x24() As Bitmap
    Get
      Return ResourceBitmap("ViewportFrame_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Viewport_Dimensions_20x20() As Bitmap
    Get
      Return ResourceBitmap("Viewport_Dimensions_20x20.png")
    End Get
  End Property

  Friend Shared ReadOnly Property VoronoiOverdoseWarning() As Bitmap
    Get
      Return ResourceBitmap("VoronoiOverdoseWarning.png")
    End Get
  End Property

  Friend Shared ReadOnly Property WavePattern_48x48() As Bitmap
    Get
      Return ResourceBitmap("WavePattern_48x48.png")
    End Get
  End Property

  ''' <summary>
  ''' The trashcan file names are lower case; manifest lookups compare names case-sensitively, so
  ''' the casing must match the embedded file.
  ''' </summary>
  Friend Shared ReadOnly Property trashcan_closed() As Bitmap
    Get
      Return ResourceBitmap("trashcan_closed.png")
    End Get
  End Property

  Friend Shared ReadOnly Property trashcan_open() As Bitmap
    Get
      Return ResourceBitmap("trashcan_open.png")
    End Get
  End Property
End Class
End Namespace
