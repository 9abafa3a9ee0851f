Namespace Grasshopper.EtoResources

  ''' <summary>
  ''' The class is Friend, so none of its accessors can be seen outside this assembly, whatever
  ''' their own modifier. It uses the same helpers as Res_CanvasToolbar and also caches nothing:
  ''' every access returns a new Bitmap that the caller owns.
  ''' </summary>
  Friend Class Res_ComponentIcons

    ''' <summary>
    ''' Looks up "Grasshopper." plus the file name, so "Obj_Timer_24x24.png" becomes
    ''' "Grasshopper.Obj_Timer_24x24.png", in the assembly that contains Res_ComponentIcons. A name
    ''' with no exact, case-sensitive match makes GetManifestResourceStream return Nothing.
    ''' </summary>
    Private Shared Function ResourceBitmap(name As String) As Eto.Drawing.Bitmap
      ' The name parameter is passed ByVal, so the caller's string is left unchanged.
      name = String.Format("Grasshopper.{0}", name)
      ' Using this class's own type ties the lookup to this assembly, even when the caller belongs
      ' to another one.
      Dim s As IO.Stream = GetType(Res_ComponentIcons).Assembly.GetManifestResourceStream(name)
      ' The stream is passed straight to the Bitmap constructor with no check in between. The
      ' caller must therefore give a file name that the assembly really contains. If it does not,
      ' the Nothing from the lookup is what reaches Eto.
      Return New Eto.Drawing.Bitmap(s)
    End Function
    ''' <summary>
    ''' Uses the same name rule as ResourceBitmap, but decodes the stream as an Icon.
    ''' </summary>
    Private Shared Function ResourceIcon(name As String) As Eto.Drawing.Icon
      ' This prefix must stay identical to the one in ResourceBitmap. If the two drifted apart,
      ' the same file name would find a resource through one helper and Nothing through the other.
      name = String.Format("Grasshopper.{0}", name)
      ' As in ResourceBitmap, the lookup is bound to this class's assembly. Each call opens a
      ' fresh stream for the resource.
      Dim s As IO.Stream = GetType(Res_ComponentIcons).Assembly.GetManifestResourceStream(name)
      ' Precondition: the named resource exists and holds data that Eto.Drawing.Icon can decode.
      ' The stream goes to the constructor without any check for Nothing.
      Return New Eto.Drawing.Icon(s)
    End Function
    ''' <summary>
    ''' Returns the whole resource as a string. A byte order mark in the file takes precedence over
    ''' the UTF-8 given here.
    ''' </summary>
    Private Shared Function ResourceString(name As String) As String
      ' Same prefix rule as the two decoding helpers, so a name such as "Readme.txt" would be
      ' looked up as "Grasshopper.Readme.txt".
      name = String.Format("Grasshopper.{0}", name)
      ' A missing resource leaves s as Nothing. The StreamReader constructor rejects a null stream
      ' with an ArgumentNullException, so a bad name fails at this point rather than returning
      ' empty text.
      Dim s As IO.Stream = GetType(Res_ComponentIcons).Assembly.GetManifestResourceStream(name)
      ' Disposing the reader closes the resource stream as well.
      Using r As New IO.StreamReader(s, System.Text.Encoding.UTF8)
        ' ReadToEnd reads from the stream's current position. For a freshly opened resource stream
        ' that is the start, so the whole text comes back. Returning from inside Using still
        ' disposes the reader on the way out.
        Return r.ReadToEnd
      End Using
    End Function

    '==========================================
    ' Accessors for the icons.
    '==========================================

    Friend Shared ReadOnly Property Balloon_Error_24x24() As Eto.Drawing.Bitmap
      Get
        ' Accessors are kept in ordinal order by file name. Adding a new one in that position
        ' keeps the list searchable by eye and keeps it matching the layout of Res_CanvasToolbar.
        Return ResourceBitmap("Balloon_Error_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Each accessor passes only the bare file name, extension included, and ResourceBitmap adds
    ''' the prefix. This getter therefore asks the assembly for
    ''' "Grasshopper.Balloon_Info_24x24.png".
    ''' </summary>
    Friend Shared ReadOnly Property Balloon_Info_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Balloon_Info_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' A worked case of the ordinal order: the three Balloon accessors sort on the letter after
    ''' "Balloon_", which is E, then I, then W.
    ''' </summary>
    Friend Shared ReadOnly Property Balloon_Warning_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Balloon_Warning_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' "Grasshopper_Core" here is part of a file name and still gets the prefix. The full resource
    ''' name is "Grasshopper.Grasshopper_Core_24x24.png", with the word appearing twice.
    ''' </summary>
    Friend Shared ReadOnly Property Grasshopper_Core_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Grasshopper_Core_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' The two "Gr" names are ordered by their third letter. The 'a' of Grasshopper is lower than
    ''' the 'o' of GroupObjects.
    ''' </summary>
    Friend Shared ReadOnly Property GroupObjects_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("GroupObjects_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Nothing is cached, so reading Icon_Black_24x24 twice yields two separate Bitmap objects.
    ''' Comparing them by reference gives False, and each one must be disposed by whoever received
    ''' it.
    ''' </summary>
    Friend Shared ReadOnly Property Icon_Black_24x24() As Eto.Drawing.Bitmap
      Get
        ' Because every call builds a new Bitmap, a caller may draw on or alter the returned image
        ' without affecting any other caller's copy.
        Return ResourceBitmap("Icon_Black_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Icon_White_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Icon_White_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' InsertParameter follows the Icon pair because the second letters compare as 'c' before 'n'.
    ''' </summary>
    Friend Shared ReadOnly Property InsertParameter_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("InsertParameter_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Jump_Object_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Jump_Object_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property MergeGroups_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("MergeGroups_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' The digit '3' sorts before every letter, so Obj_3DTextTag opens the block of Obj_ accessors.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_3DTextTag_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_3DTextTag_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_BarGraph_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_BarGraph_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' In ordinal order the digit '2' sorts before '_', so this accessor comes before
    ''' Obj_BooleanToggle_24x24.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_BooleanToggle2_24x24() As Eto.Drawing.Bitmap
      Get
        ' The compiler checks the property name but not this string literal. A typo here only
        ' shows up at run time, when the getter runs and the lookup finds no resource.
        Return ResourceBitmap("Obj_BooleanToggle2_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_BooleanToggle_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_BooleanToggle_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ButtonObject_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ButtonObject_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Obj_CherryPicker comes before Obj_ClearStructure on the second letter of the stem, 'h'
    ''' before 'l'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_CherryPicker_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_CherryPicker_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ClearStructure_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ClearStructure_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Longer names that share a stem come before the plain form, because '_' sorts after letters:
    ''' ClusterGatewayParameter, ClusterInput and ClusterOutput all precede Obj_Cluster_24x24.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_ClusterGatewayParameter_24x24() As Eto.Drawing.Bitmap
      Get
        ' The literal must match the embedded file name exactly, including case and the ".png"
        ' extension. A difference in either produces no match under the case-sensitive lookup.
        Return ResourceBitmap("Obj_ClusterGatewayParameter_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ClusterInput_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ClusterInput_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ClusterOutput_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ClusterOutput_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_Cluster_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Cluster_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Within the ColourPicker family the suffix decides. The 'C' of Channel and the 'T' of Target
    ''' both sort before '_', so the plain ColourPicker comes third.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_ColourPickerChannel_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ColourPickerChannel_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ColourPickerTarget_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ColourPickerTarget_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ColourPicker_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ColourPicker_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' ColourSwatch follows all three ColourPicker entries because the comparison is settled at 'P'
    ''' against 'S', before any suffix is reached.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_ColourSwatch_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ColourSwatch_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ColourWheel_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ColourWheel_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' CurvatureGraph and CustomPreview share "Cu" and split on the third letter, 'r' before 's'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_CurvatureGraph_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_CurvatureGraph_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_CustomPreview_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_CustomPreview_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' The DataBuffer names follow the rule for longer stems: 'A' and 'B' come before '_'.
    ''' DataRecorder comes after all three because the 'B' of Buffer is below 'R'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_DataBufferAlways_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_DataBufferAlways_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_DataBufferButton_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_DataBufferButton_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_DataBuffer_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_DataBuffer_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_DataRecorder_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_DataRecorder_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' DialKnob and DigitScroller split on the third letter, 'a' before 'g'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_DialKnob_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_DialKnob_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_DigitScroller_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_DigitScroller_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ExplodeTree_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ExplodeTree_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_FindReplacePath_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_FindReplacePath_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_FlattenStructure_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_FlattenStructure_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Gradient, Graft and GraphMapper agree on "Gra" and are ordered by the fourth letter: 'd',
    ''' then 'f', then 'p'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_Gradient_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Gradient_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_Graft_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Graft_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_GraphMapper_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_GraphMapper_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_Group_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Group_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' ImageSampler precedes IsNull on 'm' against 's', and Legend follows both because 'I' is
    ''' below 'L'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_ImageSampler_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ImageSampler_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_IsNull_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_IsNull_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_Legend_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Legend_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Ordinal order puts uppercase letters before lowercase ones, so Obj_MDSlider comes before
    ''' Obj_Markup.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_MDSlider_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_MDSlider_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Markup, MatchTree and MatrixFlip share "Ma". Markup comes first because 'r' is below 't',
    ''' and MatchTree precedes MatrixFlip because 'c' is below 'r'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_Markup_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Markup_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_MatchTree_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_MatchTree_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_MatrixFlip_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_MatrixFlip_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' MetaBallEx and MetaBallPoint take 'E' and 'P' after the shared stem. Both are below '_', so
    ''' Obj_MetaBall_24x24 closes that group.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_MetaBallEx_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_MetaBallEx_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_MetaBallPoint_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_MetaBallPoint_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_MetaBall_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_MetaBall_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_NumberSlider_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_NumberSlider_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ParamViewer_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ParamViewer_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' After "Path" the capital letters decide, so PathCompare comes before PathLexer. PieGraph,
    ''' Placeholder and PointList then follow on 'a', 'i', 'l', 'o' at the second letter.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_PathCompare_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_PathCompare_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_PathLexer_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_PathLexer_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_PieGraph_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_PieGraph_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_Placeholder_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Placeholder_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_PointList_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_PointList_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_PruneTree_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_PruneTree_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_QuickGraph_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_QuickGraph_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ReadFile_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ReadFile_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Scribble, ShiftDataPaths, SimplifyTree and SmoothNumbers are ordered by their second letter:
    ''' c, h, i, m.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_Scribble_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Scribble_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ShiftDataPaths_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ShiftDataPaths_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_SimplifyTree_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_SimplifyTree_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_SmoothNumbers_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_SmoothNumbers_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_StreamFilter_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_StreamFilter_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' StreamFilter and StreamGate differ only at 'F' against 'G'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_StreamGate_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_StreamGate_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_TextBalloon_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_TextBalloon_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_TextPanel_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_TextPanel_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_TextTag_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_TextTag_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' TimerArrow precedes Timer_24x24 because 'A' is lower than '_'. The two names look alike, so
    ''' a getter copied from one must have its literal changed too, or both properties would load
    ''' the same file.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_TimerArrow_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_TimerArrow_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_Timer_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Timer_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_TreeMask_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_TreeMask_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_TrimTree_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_TrimTree_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' UnflattenTree and Unknown share "Un" and split on 'f' against 'k'. UserObject follows on 'n'
    ''' against 's'.
    ''' </summary>
    Friend Shared ReadOnly Property Obj_UnflattenTree_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_UnflattenTree_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_Unknown_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_Unknown_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_UserObject_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_UserObject_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ValueList_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ValueList_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Obj_ValueTracker_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Obj_ValueTracker_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Param_2DInterval opens the Param_ block for the same reason Obj_3DTextTag opens the Obj_
    ''' block: a digit sorts before any letter. The whole Param_ block sits after Obj_ because 'O'
    ''' is below 'P'.
    ''' </summary>
    Friend Shared ReadOnly Property Param_2DInterval_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_2DInterval_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Arc_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Arc_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Boolean_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Boolean_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Boolean comes before Box because the third letters are 'o' and 'x'.
    ''' </summary>
    Friend Shared ReadOnly Property Param_Box_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Box_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Brep_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Brep_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Param_CacheReload comes before Param_Cache because 'R' sorts before '_'.
    ''' Param_GeometryPipeline and Param_Geometry follow the same rule.
    ''' </summary>
    Friend Shared ReadOnly Property Param_CacheReload_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_CacheReload_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Cache_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Cache_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' In the C names, 'i' before 'o' puts Circle first. Colour, Complex and Constant then follow
    ''' on their third letters, l, m, n.
    ''' </summary>
    Friend Shared ReadOnly Property Param_Circle_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Circle_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Colour_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Colour_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Complex_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Complex_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Constant_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Constant_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Culture precedes Curve on 'l' against 'r'.
    ''' </summary>
    Friend Shared ReadOnly Property Param_Culture_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Culture_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Curve_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Curve_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_DataPath_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_DataPath_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Field_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Field_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Generic_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Generic_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_GeometryPipeline_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_GeometryPipeline_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Geometry_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Geometry_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Group_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Group_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Guid_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Guid_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Integer and Interval agree on "Inte" and split at 'g' against 'r'.
    ''' </summary>
    Friend Shared ReadOnly Property Param_Integer_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Integer_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Interval_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Interval_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Line_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Line_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Location_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Location_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Matrix_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Matrix_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' MeshFace and MeshSettings carry 'F' and 'S' after the stem, both below '_', so Mesh_24x24
    ''' closes the three Mesh entries.
    ''' </summary>
    Friend Shared ReadOnly Property Param_MeshFace_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_MeshFace_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_MeshSettings_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_MeshSettings_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Mesh_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Mesh_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Number_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Number_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' OGLShader starts with capitals, but 'O' already lies between the 'N' of Number and the 'P'
    ''' of Path, so case does not change its place here.
    ''' </summary>
    Friend Shared ReadOnly Property Param_OGLShader_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_OGLShader_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Path_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Path_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Plane_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Plane_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Point_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Point_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' ReadCache, Receiver and Rectangle split at the fourth letter, 'a' before 'c'. Receiver and
    ''' Rectangle then split at the fifth letter, 'e' before 't'.
    ''' </summary>
    Friend Shared ReadOnly Property Param_ReadCache_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_ReadCache_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Receiver_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Receiver_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Rectangle_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Rectangle_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Script_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Script_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_String_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_String_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Surface_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Surface_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Time precedes Transform on 'i' against 'r'.
    ''' </summary>
    Friend Shared ReadOnly Property Param_Time_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Time_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Transform_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Transform_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_Vector_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_Vector_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Param_WriteCache_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Param_WriteCache_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Relay_24x24 has no Param_ prefix. 'P' sorts before 'R', so the R, S and U names come after
    ''' the whole Param_ block, and Relay precedes RemoveParameter on 'l' against 'm'.
    ''' </summary>
    Friend Shared ReadOnly Property Relay_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Relay_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property RemoveParameter_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("RemoveParameter_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property SplitGroup_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("SplitGroup_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property UngroupObjects_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("UngroupObjects_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Widget_ names come last because 'W' is the highest first letter among the file names here.
    ''' Within them, Align, Compass, Markov and Profiler follow their first letters A, C, M, P.
    ''' </summary>
    Friend Shared ReadOnly Property Widget_Align_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Widget_Align_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Widget_Compass_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Widget_Compass_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Widget_Markov_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Widget_Markov_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Widget_Profiler_24x24() As Eto.Drawing.Bitmap
      Get
        ' A new accessor is a getter that calls ResourceBitmap with the exact file name. The
        ' assembly must also contain a manifest resource whose full name is "Grasshopper."
        ' followed by that file name, or the lookup returns Nothing.
        Return ResourceBitmap("Widget_Profiler_24x24.png")
      End Get
    End Property

  End Class

End Namespace
