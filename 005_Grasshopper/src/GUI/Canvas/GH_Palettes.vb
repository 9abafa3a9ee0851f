Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' Global canvas colour styles, as standard/selected pairs. All of them are Nothing until
  ''' CreatePalettes has run.
  ''' </summary>
  Public Module GH_Palettes

    Public palette_black_standard As GH_Palette_Style
    Public palette_black_selected As GH_Palette_Style

    Public palette_grey_standard As GH_Palette_Style
    Public palette_grey_selected As GH_Palette_Style

    Public palette_white_standard As GH_Palette_Style
    Public palette_white_selected As GH_Palette_Style

    Public palette_blue_standard As GH_Palette_Style
    Public palette_blue_selected As GH_Palette_Style

    Public palette_brown_standard As GH_Palette_Style
    Public palette_brown_selected As GH_Palette_Style

    Public palette_pink_standard As GH_Palette_Style
    Public palette_pink_selected As GH_Palette_Style

    Public palette_trans_standard As GH_Palette_Style
    Public palette_trans_selected As GH_Palette_Style


    Public palette_normal_standard As GH_Palette_Style
    Public palette_normal_selected As GH_Palette_Style

    Public palette_hidden_standard As GH_Palette_Style
    Public palette_hidden_selected As GH_Palette_Style

    Public palette_locked_standard As GH_Palette_Style
    Public palette_locked_selected As GH_Palette_Style

    Public palette_warning_standard As GH_Palette_Style
    Public palette_warning_selected As GH_Palette_Style

    Public palette_error_standard As GH_Palette_Style
    Public palette_error_selected As GH_Palette_Style

    '-----{ Local Functions }-----'

    Private Function RGB(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
      ' This local RGB returns a Color, not the Integer of the VB runtime RGB, so GetValue
      ' receives Color defaults.
      Return Color.FromArgb(R, G, B)
    End Function
    Private Function RGB(ByVal A As Integer, ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
      ' Alpha comes first: RGB(100, 200, 200, 200) is a light grey at 100/255, about 39% opacity.
      Return Color.FromArgb(A, R, G, B)
    End Function

    ''' <summary>
    ''' Any message level not listed here, including levels added later, falls through to Pink.
    ''' </summary>
    Public Function DefaultPalette(ByVal obj As Kernel.IGH_ActiveObject) As GH_Palette
      Select Case obj.RuntimeMessageLevel
        Case GH_RuntimeMessageLevel.Blank
          Return GH_Palette.Normal
        Case GH_RuntimeMessageLevel.Warning
          Return GH_Palette.Warning
        Case GH_RuntimeMessageLevel.Error
          Return GH_Palette.Error
        Case Else
          Return GH_Palette.Pink
      End Select
    End Function

    Public Sub CreatePalettes()
      ' Every colour is read under "<palette>.<std|sel>.<fill|edge|text>" in the
      ' "grasshopper_colours" settings, with the literal colour as the fallback. The settings are
      ' written back once, after every palette is built.
      Dim settings As New GH_SettingsServer("grasshopper_colours")

      palette_normal_standard = New GH_Palette_Style( _
        settings.GetValue("normal.std.fill", RGB(200, 200, 200)), _
        settings.GetValue("normal.std.edge", RGB(50, 50, 50)), _
        settings.GetValue("normal.std.text", RGB(0, 0, 0)))
      palette_normal_selected = New GH_Palette_Style( _
        settings.GetValue("normal.sel.fill", RGB(130, 215, 50)), _
        settings.GetValue("normal.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("normal.sel.text", RGB(0, 25, 0)))

      palette_hidden_standard = New GH_Palette_Style( _
        settings.GetValue("hidden.std.fill", RGB(140, 140, 155)), _
        settings.GetValue("hidden.std.edge", RGB(35, 35, 35)), _
        settings.GetValue("hidden.std.text", RGB(0, 0, 0)))
      palette_hidden_selected = New GH_Palette_Style( _
        settings.GetValue("hidden.sel.fill", RGB(80, 180, 10)), _
        settings.GetValue("hidden.sel.edge", RGB(0, 35, 0)), _
        settings.GetValue("hidden.sel.text", RGB(0, 25, 0)))

      palette_locked_standard = New GH_Palette_Style( _
        settings.GetValue("locked.std.fill", RGB(120, 120, 120)), _
        settings.GetValue("locked.std.edge", RGB(90, 90, 90)), _
        settings.GetValue("locked.std.text", RGB(70, 70, 70)))
      palette_locked_selected = New GH_Palette_Style( _
        settings.GetValue("locked.sel.fill", RGB(110, 150, 115)), _
        settings.GetValue("locked.sel.edge", RGB(40, 70, 40)), _
        settings.GetValue("locked.sel.text", RGB(75, 100, 65)))

      palette_warning_standard = New GH_Palette_Style( _
        settings.GetValue("warning.std.fill", RGB(255, 140, 20)), _
        settings.GetValue("warning.std.edge", RGB(80, 10, 0)), _
        settings.GetValue("warning.std.text", RGB(0, 0, 0)))
      palette_warning_selected = New GH_Palette_Style( _
        settings.GetValue("warning.sel.fill", RGB(185, 205, 0)), _
        settings.GetValue("warning.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("warning.sel.text", RGB(0, 0, 0)))

      palette_error_standard = New GH_Palette_Style( _
        settings.GetValue("error.std.fill", RGB(200, 0, 0)), _
        settings.GetValue("error.std.edge", RGB(60, 0, 0)), _
        settings.GetValue("error.std.text", RGB(0, 0, 0)))
      palette_error_selected = New GH_Palette_Style( _
        settings.GetValue("error.sel.fill", RGB(125, 155, 0)), _
        settings.GetValue("error.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("error.sel.text", RGB(255, 255, 255)))


      ' White uses the same default colours as Normal. They differ only when the user overrides
      ' the keys.
      palette_white_standard = New GH_Palette_Style( _
        settings.GetValue("white.std.fill", RGB(200, 200, 200)), _
        settings.GetValue("white.std.edge", RGB(50, 50, 50)), _
        settings.GetValue("white.std.text", RGB(0, 0, 0)))
      palette_white_selected = New GH_Palette_Style( _
        settings.GetValue("white.sel.fill", RGB(130, 215, 50)), _
        settings.GetValue("white.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("white.sel.text", RGB(0, 25, 0)))

      palette_grey_standard = New GH_Palette_Style( _
        settings.GetValue("grey.std.fill", RGB(150, 150, 150)), _
        settings.GetValue("grey.std.edge", RGB(20, 20, 20)), _
        settings.GetValue("grey.std.text", RGB(0, 0, 0)))
      palette_grey_selected = New GH_Palette_Style( _
        settings.GetValue("grey.sel.fill", RGB(120, 180, 120)), _
        settings.GetValue("grey.sel.edge", RGB(0, 35, 0)), _
        settings.GetValue("grey.sel.text", RGB(0, 20, 0)))

      palette_black_standard = New GH_Palette_Style( _
        settings.GetValue("black.std.fill", RGB(50, 50, 50)), _
        settings.GetValue("black.std.edge", RGB(0, 0, 0)), _
        settings.GetValue("black.std.text", RGB(255, 255, 255)))
      palette_black_selected = New GH_Palette_Style( _
        settings.GetValue("black.sel.fill", RGB(25, 60, 25)), _
        settings.GetValue("black.sel.edge", RGB(0, 35, 0)), _
        settings.GetValue("black.sel.text", RGB(190, 250, 180)))

      palette_blue_standard = New GH_Palette_Style( _
        settings.GetValue("blue.std.fill", RGB(90, 115, 235)), _
        settings.GetValue("blue.std.edge", RGB(0, 55, 100)), _
        settings.GetValue("blue.std.text", RGB(0, 0, 0)))
      palette_blue_selected = New GH_Palette_Style( _
        settings.GetValue("blue.sel.fill", RGB(70, 220, 100)), _
        settings.GetValue("blue.sel.edge", RGB(5, 90, 55)), _
        settings.GetValue("blue.sel.text", RGB(0, 0, 0)))


      palette_brown_standard = New GH_Palette_Style( _
        settings.GetValue("brown.std.fill", RGB(140, 80, 30)), _
        settings.GetValue("brown.std.edge", RGB(50, 20, 0)), _
        settings.GetValue("brown.std.text", RGB(0, 0, 0)))
      palette_brown_selected = New GH_Palette_Style( _
        settings.GetValue("brown.sel.fill", RGB(135, 145, 10)), _
        settings.GetValue("brown.sel.edge", RGB(35, 50, 0)), _
        settings.GetValue("brown.sel.text", RGB(0, 0, 0)))

      palette_pink_standard = New GH_Palette_Style( _
        settings.GetValue("pink.std.fill", RGB(255, 0, 125)), _
        settings.GetValue("pink.std.edge", RGB(100, 0, 50)), _
        settings.GetValue("pink.std.text", RGB(0, 0, 0)))
      palette_pink_selected = New GH_Palette_Style( _
        settings.GetValue("pink.sel.fill", RGB(160, 210, 30)), _
        settings.GetValue("pink.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("pink.sel.text", RGB(255, 255, 255)))

      ' Only the fill of the trans palettes is translucent. Edges and text stay opaque.
      palette_trans_standard = New GH_Palette_Style( _
        settings.GetValue("trans.std.fill", RGB(100, 200, 200, 200)), _
        settings.GetValue("trans.std.edge", RGB(30, 30, 30)), _
        settings.GetValue("trans.std.text", RGB(0, 0, 0)))
      palette_trans_selected = New GH_Palette_Style( _
        settings.GetValue("trans.sel.fill", RGB(125, 75, 225, 125)), _
        settings.GetValue("trans.sel.edge", RGB(10, 65, 25)), _
        settings.GetValue("trans.sel.text", RGB(0, 30, 15)))

      ' Cache all those settings :)
      settings.WritePersistentSettings()
    End Sub

  End Module 'End of GH_Palette Support module
End Namespace
