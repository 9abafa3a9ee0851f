Namespace Grasshopper.EtoResources
Friend Class Res_ContextMenus

#Region "private"
  Private Shared Function ResourceBitmap(name As String) As Eto.Drawing.Bitmap
    name = String.Format("Grasshopper.{0}", name)
    Dim stream As System.IO.Stream = GetType(Res_ContextMenus).Assembly.GetManifestResourceStream(name)
    Return New Eto.Drawing.Bitmap(stream)
  End Function
  Private Shared Function ResourceIcon(name As String) As Eto.Drawing.Icon
    name = String.Format("Grasshopper.{0}", name)
    Dim stream As System.IO.Stream = GetType(Res_ContextMenus).Assembly.GetManifestResourceStream(name)
    Return New Eto.Drawing.Icon(stream)
  End Function
  Private Shared Function ResourceString(name As String) As String
    name = String.Format("Grasshopper.{0}", name)
    Dim str As String
    Dim stream As System.IO.Stream = GetType(Res_ContextMenus).Assembly.GetManifestResourceStream(name)
    Using reader As New System.IO.StreamReader(stream, System.Text.Encoding.UTF8)
      str = reader.ReadToEnd
    End Using
    Return str
  End Function
#End Region

  Friend Shared ReadOnly Property Access_Item_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Access_Item_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Access_List_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Access_List_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Access_Tree_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Access_Tree_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Align_Bottom_11x11 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Align_Bottom_11x11.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Align_Horizontal_11x11 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Align_Horizontal_11x11.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Align_Left_11x11 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Align_Left_11x11.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Align_Right_11x11 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Align_Right_11x11.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Align_Top_11x11 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Align_Top_11x11.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Align_Vertical_11x11 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Align_Vertical_11x11.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ClusterInfo_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ClusterInfo_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ColourWheelBichromatic As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ColourWheelBichromatic.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ColourWheelComplementary As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ColourWheelComplementary.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ColourWheelMonochromatic As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ColourWheelMonochromatic.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ColourWheelTetrachromatic As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ColourWheelTetrachromatic.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ColourWheelTetrad As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ColourWheelTetrad.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ColourWheelTriad As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ColourWheelTriad.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ColourWheelTrichromatic As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ColourWheelTrichromatic.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Component_Display_Default As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Component_Display_Default.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Component_Display_Icon As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Component_Display_Icon.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Component_Display_Name As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Component_Display_Name.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Distribute_Horizontal_11x11 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Distribute_Horizontal_11x11.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Distribute_Vertical_11x11 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Distribute_Vertical_11x11.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Edit_PanelText_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Edit_PanelText_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ErrorSymbol_20x20 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ErrorSymbol_20x20.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Font_Comic_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Font_Comic_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Font_Courier_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Font_Courier_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Font_SansSerif_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Font_SansSerif_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Font_TimesNewRoman_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Font_TimesNewRoman_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Font_Trebuchet_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Font_Trebuchet_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Bezier_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Bezier_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Blank_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Blank_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Conic_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Conic_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_DoubleSine_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_DoubleSine_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Gaussian_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Gaussian_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Linear_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Linear_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Parabola_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Parabola_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Perlin_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Perlin_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Power_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Power_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Sinc_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Sinc_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_Sine_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_Sine_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Graph_SquareRoot_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Graph_SquareRoot_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GroupTag_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GroupTag_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Group_Boxes_Outline_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Group_Boxes_Outline_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Group_Boxes_Outline_20x20 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Group_Boxes_Outline_20x20.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Group_MetaBall_Outline_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Group_MetaBall_Outline_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Group_MetaBall_Outline_20x20 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Group_MetaBall_Outline_20x20.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Group_Rectangle_Outline_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Group_Rectangle_Outline_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Group_Rectangle_Outline_20x20 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Group_Rectangle_Outline_20x20.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Help_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Help_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property LegendDiscreteHorizontal_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("LegendDiscreteHorizontal_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property LegendDiscreteVertical_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("LegendDiscreteVertical_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property LegendSmoothHorizontal_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("LegendSmoothHorizontal_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property LegendSmoothVertical_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("LegendSmoothVertical_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Markov_BottomLeft_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Markov_BottomLeft_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Markov_BottomRight_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Markov_BottomRight_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Markov_TopLeft_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Markov_TopLeft_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Markov_TopRight_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Markov_TopRight_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Match_CrossReference_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Match_CrossReference_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Match_LongestList_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Match_LongestList_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Match_ShortestList_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Match_ShortestList_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Degrees_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Degrees_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Expression_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Expression_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Flatten_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Flatten_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Graft_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Graft_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Invert_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Invert_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Normalise_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Normalise_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Principal_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Principal_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Reverse_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Reverse_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Simplify_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Simplify_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Modifier_Synchronize_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Modifier_Synchronize_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Panel_AlignCenter_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Panel_AlignCenter_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Panel_AlignLeft_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Panel_AlignLeft_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Panel_AlignRight_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Panel_AlignRight_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Panel_DrawIndices_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Panel_DrawIndices_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Panel_DrawPaths_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Panel_DrawPaths_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Panel_MultilineData_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Panel_MultilineData_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Panel_StreamContents_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Panel_StreamContents_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Panel_StreamDestination_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Panel_StreamDestination_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ParamViewer_DrawTree_16X16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ParamViewer_DrawTree_16X16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property RemarkSymbol_20x20 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("RemarkSymbol_20x20.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sample_Channel_Alpha_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sample_Channel_Alpha_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sample_Channel_Blue_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sample_Channel_Blue_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sample_Channel_Colour_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sample_Channel_Colour_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sample_Channel_Green_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sample_Channel_Green_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sample_Channel_Hue_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sample_Channel_Hue_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sample_Channel_Luminance_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sample_Channel_Luminance_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sample_Channel_Red_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sample_Channel_Red_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sample_Channel_Saturation_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sample_Channel_Saturation_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sampling_Clamp_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sampling_Clamp_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sampling_Flip_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sampling_Flip_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Sampling_Tile_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Sampling_Tile_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property ValueList_Cyclical_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("ValueList_Cyclical_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Variable_Params_Input_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Variable_Params_Input_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property Variable_Params_Output_16x16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("Variable_Params_Output_16x16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property WarningSymbol_20x20 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("WarningSymbol_20x20.png")
    End Get
  End Property
  Friend Shared ReadOnly Property WireDisplay_Default As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("WireDisplay_Default.png")
    End Get
  End Property
  Friend Shared ReadOnly Property WireDisplay_Faint As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("WireDisplay_Faint.png")
    End Get
  End Property
  Friend Shared ReadOnly Property WireDisplay_Hidden As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("WireDisplay_Hidden.png")
    End Get
  End Property

End Class
End Namespace
