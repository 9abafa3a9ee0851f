Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' Global canvas colour styles, as standard/selected pairs. All of them are Nothing until
  ''' CreatePalettes has run.
  ''' </summary>
  Public Module GH_Skin

    ''' <summary>
    ''' Each pair holds the style for an unselected object and the style for a selected one.
    ''' GetPalette picks between them with its selected flag, and SaveSkin writes both halves under
    ''' the prefixes "&lt;colour&gt;.std" and "&lt;colour&gt;.sel".
    ''' </summary>
    Public palette_black_standard As GH_PaletteStyle
    Public palette_black_selected As GH_PaletteStyle

    Public palette_grey_standard As GH_PaletteStyle
    Public palette_grey_selected As GH_PaletteStyle

    Public palette_white_standard As GH_PaletteStyle
    Public palette_white_selected As GH_PaletteStyle

    Public palette_blue_standard As GH_PaletteStyle
    Public palette_blue_selected As GH_PaletteStyle

    Public palette_brown_standard As GH_PaletteStyle
    Public palette_brown_selected As GH_PaletteStyle

    Public palette_pink_standard As GH_PaletteStyle
    Public palette_pink_selected As GH_PaletteStyle

    ''' <summary>
    ''' The trans pair is the only one built with the four-argument RGB, so its fills are the only
    ''' colours here that are partly see-through by default.
    ''' </summary>
    Public palette_trans_standard As GH_PaletteStyle
    Public palette_trans_selected As GH_PaletteStyle


    ''' <summary>
    ''' Normal is also the pair GetPalette returns for any palette value it does not match
    ''' explicitly.
    ''' </summary>
    Public palette_normal_standard As GH_PaletteStyle
    Public palette_normal_selected As GH_PaletteStyle

    Public palette_hidden_standard As GH_PaletteStyle
    Public palette_hidden_selected As GH_PaletteStyle

    Public palette_locked_standard As GH_PaletteStyle
    Public palette_locked_selected As GH_PaletteStyle

    Public palette_warning_standard As GH_PaletteStyle
    Public palette_warning_selected As GH_PaletteStyle

    Public palette_error_standard As GH_PaletteStyle
    Public palette_error_selected As GH_PaletteStyle

    ''' <summary>
    ''' LoadSkin sets these to the same instances as the normal, hidden, locked, white and grey
    ''' standard styles, so they have no settings keys of their own. SaveSkin does not list them
    ''' either; whatever they show is saved through the palette they share.
    ''' </summary>
    Public param_primary_standard As GH_PaletteStyle
    Public param_primary_hidden As GH_PaletteStyle
    Public param_primary_locked As GH_PaletteStyle
    Public param_primary_exposed As GH_PaletteStyle
    Public param_primary_stored As GH_PaletteStyle

    ''' <summary>
    ''' The fields below start from these literal colours, but LoadSkin passes each field's current
    ''' value as its fallback. If one is changed in code before LoadSkin runs and no key is stored,
    ''' the changed value survives.
    ''' </summary>
    Public canvas_back As Color = Color.FromArgb(212, 208, 200)
    ''' <summary>
    ''' Alpha 30 of 255 gives black at about 12% opacity, so the grid darkens the background only
    ''' slightly.
    ''' </summary>
    Public canvas_grid As Color = Color.FromArgb(30, 0, 0, 0)
    ''' <summary>
    ''' These Integer fields, like the Boolean canvas_mono, go through the same GetValue and
    ''' SetValue calls as the colours and are stored beside them under "canvas.grid.col" and
    ''' "canvas.grid.row".
    ''' </summary>
    Public canvas_grid_col As Integer = 150
    Public canvas_grid_row As Integer = 50
    Public canvas_edge As Color = Color.FromArgb(255, 0, 0, 0)
    ''' <summary>
    ''' Black at alpha 80, about 31% opacity. canvas_shade_size is stored separately under
    ''' "canvas.shade.size".
    ''' </summary>
    Public canvas_shade As Color = Color.FromArgb(80, 0, 0, 0)
    Public canvas_shade_size As Integer = 30
    Public canvas_mono As Boolean = False
    Public canvas_mono_color As Color = Color.White

    ''' <summary>
    ''' The wire colours mix alphas. The default and wire_selected_b are translucent black,
    ''' wire_empty is orange at alpha 180, and wire_selected_a is built with the three-argument
    ''' FromArgb and so is opaque.
    ''' </summary>
    Public wire_default As Color = Color.FromArgb(150, 0, 0, 0)
    Public wire_empty As Color = Color.FromArgb(180, 255, 60, 0)
    Public wire_selected_a As Color = Color.FromArgb(125, 210, 40)
    Public wire_selected_b As Color = Color.FromArgb(50, 0, 0, 0)

    Public panel_back As Color = Color.FromArgb(255, 250, 90)
    Public panel_fore As Color = Color.Black

    Public graph_back_fill As Color = Color.FromArgb(255, 255, 255)
    Public graph_back_outline As Color = Color.FromArgb(0, 0, 0)
    Public graph_back_inline As Color = Color.FromArgb(190, 190, 190)

    '-----{ Local Functions }-----'

    Private Function RGB(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
      ' This local RGB returns a Color, not the Integer of the VB runtime RGB, so GetValue
      ' receives Color defaults.
      Return Color.FromArgb(R, G, B)
    End Function
    ''' <summary>
    ''' Overload resolution picks this form only when four arguments are given. Every three-argument
    ''' call in CreatePalettes gets an opaque colour instead.
    ''' </summary>
    Private Function RGB(ByVal A As Integer, ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
      ' Alpha comes first: RGB(100, 200, 200, 200) is a light grey at 100/255, about 39% opacity.
      Return Color.FromArgb(A, R, G, B)
    End Function

    ''' <summary>
    ''' Any message level not listed here, including levels added later, falls through to Pink.
    ''' </summary>
    Public Function DefaultPalette(ByVal obj As Kernel.IGH_ActiveObject) As GH_Palette
      ' obj must not be Nothing, because reading RuntimeMessageLevel on it would throw. For
      ' example, an object at Warning level gets GH_Palette.Warning, which GetPalette then maps to
      ' the warning pair.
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

    ''' <summary>
    ''' Re-running this replaces every palette instance with stored or literal colours. Unlike
    ''' LoadSkin's fields, it never falls back to the current in-memory styles.
    ''' </summary>
    Public Sub CreatePalettes()
      ' Every colour is read under "<palette>.<std|sel>.<fill|edge|text>" in the
      ' "grasshopper_colours" settings, with the literal colour as the fallback. The settings are
      ' written back once, after every palette is built.
      Dim settings As New GH_SettingsServer("grasshopper_colours")

      ' With no stored keys, normal is a mid-grey fill of 200,200,200 with a dark edge and black
      ' text. Its selected twin switches to a green fill.
      palette_normal_standard = New GH_PaletteStyle( _
        settings.GetValue("normal.std.fill", RGB(200, 200, 200)), _
        settings.GetValue("normal.std.edge", RGB(50, 50, 50)), _
        settings.GetValue("normal.std.text", RGB(0, 0, 0)))
      palette_normal_selected = New GH_PaletteStyle( _
        settings.GetValue("normal.sel.fill", RGB(130, 215, 50)), _
        settings.GetValue("normal.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("normal.sel.text", RGB(0, 25, 0)))

      ' The hidden defaults keep the normal pattern but with a darker, slightly blue fill
      ' (140,140,155) and a darker edge.
      palette_hidden_standard = New GH_PaletteStyle( _
        settings.GetValue("hidden.std.fill", RGB(140, 140, 155)), _
        settings.GetValue("hidden.std.edge", RGB(35, 35, 35)), _
        settings.GetValue("hidden.std.text", RGB(0, 0, 0)))
      palette_hidden_selected = New GH_PaletteStyle( _
        settings.GetValue("hidden.sel.fill", RGB(80, 180, 10)), _
        settings.GetValue("hidden.sel.edge", RGB(0, 35, 0)), _
        settings.GetValue("hidden.sel.text", RGB(0, 25, 0)))

      ' The locked defaults use greys close to one another for fill, edge and text: 120, 90 and
      ' 70.
      palette_locked_standard = New GH_PaletteStyle( _
        settings.GetValue("locked.std.fill", RGB(120, 120, 120)), _
        settings.GetValue("locked.std.edge", RGB(90, 90, 90)), _
        settings.GetValue("locked.std.text", RGB(70, 70, 70)))
      palette_locked_selected = New GH_PaletteStyle( _
        settings.GetValue("locked.sel.fill", RGB(110, 150, 115)), _
        settings.GetValue("locked.sel.edge", RGB(40, 70, 40)), _
        settings.GetValue("locked.sel.text", RGB(75, 100, 65)))

      ' Every selected style built here uses a green or greenish fill and a dark green edge, so
      ' selection looks alike across palettes whatever the standard colour.
      palette_warning_standard = New GH_PaletteStyle( _
        settings.GetValue("warning.std.fill", RGB(255, 140, 20)), _
        settings.GetValue("warning.std.edge", RGB(80, 10, 0)), _
        settings.GetValue("warning.std.text", RGB(0, 0, 0)))
      palette_warning_selected = New GH_PaletteStyle( _
        settings.GetValue("warning.sel.fill", RGB(185, 205, 0)), _
        settings.GetValue("warning.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("warning.sel.text", RGB(0, 0, 0)))

      palette_error_standard = New GH_PaletteStyle( _
        settings.GetValue("error.std.fill", RGB(200, 0, 0)), _
        settings.GetValue("error.std.edge", RGB(60, 0, 0)), _
        settings.GetValue("error.std.text", RGB(0, 0, 0)))
      ' The error selected text is white (255,255,255) where the standard error text is black.
      palette_error_selected = New GH_PaletteStyle( _
        settings.GetValue("error.sel.fill", RGB(125, 155, 0)), _
        settings.GetValue("error.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("error.sel.text", RGB(255, 255, 255)))


      ' White uses the same default colours as Normal. They differ only when the user overrides
      ' the keys.
      palette_white_standard = New GH_PaletteStyle( _
        settings.GetValue("white.std.fill", RGB(200, 200, 200)), _
        settings.GetValue("white.std.edge", RGB(50, 50, 50)), _
        settings.GetValue("white.std.text", RGB(0, 0, 0)))
      palette_white_selected = New GH_PaletteStyle( _
        settings.GetValue("white.sel.fill", RGB(130, 215, 50)), _
        settings.GetValue("white.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("white.sel.text", RGB(0, 25, 0)))

      ' The grey pair also serves as param_primary_stored once LoadSkin has run.
      palette_grey_standard = New GH_PaletteStyle( _
        settings.GetValue("grey.std.fill", RGB(150, 150, 150)), _
        settings.GetValue("grey.std.edge", RGB(20, 20, 20)), _
        settings.GetValue("grey.std.text", RGB(0, 0, 0)))
      palette_grey_selected = New GH_PaletteStyle( _
        settings.GetValue("grey.sel.fill", RGB(120, 180, 120)), _
        settings.GetValue("grey.sel.edge", RGB(0, 35, 0)), _
        settings.GetValue("grey.sel.text", RGB(0, 20, 0)))

      ' Black is one of the pairs with light text by default: white when standard, pale green when
      ' selected.
      palette_black_standard = New GH_PaletteStyle( _
        settings.GetValue("black.std.fill", RGB(50, 50, 50)), _
        settings.GetValue("black.std.edge", RGB(0, 0, 0)), _
        settings.GetValue("black.std.text", RGB(255, 255, 255)))
      palette_black_selected = New GH_PaletteStyle( _
        settings.GetValue("black.sel.fill", RGB(25, 60, 25)), _
        settings.GetValue("black.sel.edge", RGB(0, 35, 0)), _
        settings.GetValue("black.sel.text", RGB(190, 250, 180)))

      palette_blue_standard = New GH_PaletteStyle( _
        settings.GetValue("blue.std.fill", RGB(90, 115, 235)), _
        settings.GetValue("blue.std.edge", RGB(0, 55, 100)), _
        settings.GetValue("blue.std.text", RGB(0, 0, 0)))
      palette_blue_selected = New GH_PaletteStyle( _
        settings.GetValue("blue.sel.fill", RGB(70, 220, 100)), _
        settings.GetValue("blue.sel.edge", RGB(5, 90, 55)), _
        settings.GetValue("blue.sel.text", RGB(0, 0, 0)))


      ' The brown pair is read, cached and saved like every other pair.
      palette_brown_standard = New GH_PaletteStyle( _
        settings.GetValue("brown.std.fill", RGB(140, 80, 30)), _
        settings.GetValue("brown.std.edge", RGB(50, 20, 0)), _
        settings.GetValue("brown.std.text", RGB(0, 0, 0)))
      palette_brown_selected = New GH_PaletteStyle( _
        settings.GetValue("brown.sel.fill", RGB(135, 145, 10)), _
        settings.GetValue("brown.sel.edge", RGB(35, 50, 0)), _
        settings.GetValue("brown.sel.text", RGB(0, 0, 0)))

      palette_pink_standard = New GH_PaletteStyle( _
        settings.GetValue("pink.std.fill", RGB(255, 0, 125)), _
        settings.GetValue("pink.std.edge", RGB(100, 0, 50)), _
        settings.GetValue("pink.std.text", RGB(0, 0, 0)))
      palette_pink_selected = New GH_PaletteStyle( _
        settings.GetValue("pink.sel.fill", RGB(160, 210, 30)), _
        settings.GetValue("pink.sel.edge", RGB(0, 50, 0)), _
        settings.GetValue("pink.sel.text", RGB(255, 255, 255)))

      ' Only the fill of the trans palettes is translucent. Edges and text stay opaque.
      palette_trans_standard = New GH_PaletteStyle( _
        settings.GetValue("trans.std.fill", RGB(100, 200, 200, 200)), _
        settings.GetValue("trans.std.edge", RGB(30, 30, 30)), _
        settings.GetValue("trans.std.text", RGB(0, 0, 0)))
      ' Alpha 125 makes the selected fill roughly 49% opaque, a little more solid than the
      ' standard trans fill at 100.
      palette_trans_selected = New GH_PaletteStyle( _
        settings.GetValue("trans.sel.fill", RGB(125, 75, 225, 125)), _
        settings.GetValue("trans.sel.edge", RGB(10, 65, 25)), _
        settings.GetValue("trans.sel.text", RGB(0, 30, 15)))

      ' Cache all those settings :)
      settings.WritePersistentSettings()
    End Sub

    ''' <summary>Reads every skin colour from the settings, with the built-in colours as the fallback.</summary>
    Public Sub LoadSkin()
      ' This must run first. Otherwise the param_primary fields would take the palette fields
      ' while they are still Nothing on the first load.
      CreatePalettes()
      param_primary_standard = palette_normal_standard
      param_primary_hidden = palette_hidden_standard
      param_primary_locked = palette_locked_standard
      param_primary_exposed = palette_white_standard
      param_primary_stored = palette_grey_standard

      ' A second server is opened on the same "grasshopper_colours" settings after CreatePalettes
      ' has written its palette values. Unlike CreatePalettes, this part of LoadSkin does not
      ' write back, so unstored canvas keys stay unstored.
      Dim settings As New GH_SettingsServer("grasshopper_colours")
      ' Passing the field itself as the default means a key that is not stored leaves the field
      ' unchanged. For example, with no "canvas.back" key, canvas_back stays 212,208,200.
      canvas_back = settings.GetValue("canvas.back", canvas_back)
      canvas_grid = settings.GetValue("canvas.grid", canvas_grid)
      canvas_grid_col = settings.GetValue("canvas.grid.col", canvas_grid_col)
      canvas_grid_row = settings.GetValue("canvas.grid.row", canvas_grid_row)
      canvas_edge = settings.GetValue("canvas.edge", canvas_edge)
      canvas_shade = settings.GetValue("canvas.shade", canvas_shade)
      canvas_shade_size = settings.GetValue("canvas.shade.size", canvas_shade_size)
      canvas_mono = settings.GetValue("canvas.mono", canvas_mono)
      canvas_mono_color = settings.GetValue("canvas.mono.color", canvas_mono_color)
      wire_default = settings.GetValue("wire.default", wire_default)
      wire_empty = settings.GetValue("wire.empty", wire_empty)
      wire_selected_a = settings.GetValue("wire.selected.a", wire_selected_a)
      wire_selected_b = settings.GetValue("wire.selected.b", wire_selected_b)
      panel_back = settings.GetValue("panel.back", panel_back)
      panel_fore = settings.GetValue("panel.fore", panel_fore)
      graph_back_fill = settings.GetValue("graph.back.fill", graph_back_fill)
      graph_back_outline = settings.GetValue("graph.back.outline", graph_back_outline)
      graph_back_inline = settings.GetValue("graph.back.inline", graph_back_inline)
    End Sub

    ''' <summary>Writes every skin colour to the settings file.</summary>
    Public Sub SaveSkin()
      Dim settings As New GH_SettingsServer("grasshopper_colours")
      ' The keys are the same prefixes CreatePalettes reads. For example, "normal.std" plus
      ' ".fill" gives "normal.std.fill", so a save followed by a load round-trips each colour.
      Dim palettes As New Dictionary(Of String, GH_PaletteStyle) From {
        {"normal.std", palette_normal_standard}, {"normal.sel", palette_normal_selected},
        {"hidden.std", palette_hidden_standard}, {"hidden.sel", palette_hidden_selected},
        {"locked.std", palette_locked_standard}, {"locked.sel", palette_locked_selected},
        {"warning.std", palette_warning_standard}, {"warning.sel", palette_warning_selected},
        {"error.std", palette_error_standard}, {"error.sel", palette_error_selected},
        {"white.std", palette_white_standard}, {"white.sel", palette_white_selected},
        {"grey.std", palette_grey_standard}, {"grey.sel", palette_grey_selected},
        {"black.std", palette_black_standard}, {"black.sel", palette_black_selected},
        {"blue.std", palette_blue_standard}, {"blue.sel", palette_blue_selected},
        {"brown.std", palette_brown_standard}, {"brown.sel", palette_brown_selected},
        {"pink.std", palette_pink_standard}, {"pink.sel", palette_pink_selected},
        {"trans.std", palette_trans_standard}, {"trans.sel", palette_trans_selected}}
      For Each pair As KeyValuePair(Of String, GH_PaletteStyle) In palettes
        ' Before any LoadSkin or CreatePalettes call, every palette is Nothing. Such entries are
        ' skipped, so only the canvas, wire, panel and graph values below are written.
        If pair.Value Is Nothing Then Continue For
        settings.SetValue(pair.Key & ".fill", pair.Value.Fill)
        settings.SetValue(pair.Key & ".edge", pair.Value.Edge)
        settings.SetValue(pair.Key & ".text", pair.Value.Text)
      Next
      ' The keys here match the ones LoadSkin reads, so each saved value comes back on the next
      ' load.
      settings.SetValue("canvas.back", canvas_back)
      settings.SetValue("canvas.grid", canvas_grid)
      settings.SetValue("canvas.grid.col", canvas_grid_col)
      settings.SetValue("canvas.grid.row", canvas_grid_row)
      settings.SetValue("canvas.edge", canvas_edge)
      settings.SetValue("canvas.shade", canvas_shade)
      settings.SetValue("canvas.shade.size", canvas_shade_size)
      settings.SetValue("canvas.mono", canvas_mono)
      settings.SetValue("canvas.mono.color", canvas_mono_color)
      settings.SetValue("wire.default", wire_default)
      settings.SetValue("wire.empty", wire_empty)
      settings.SetValue("wire.selected.a", wire_selected_a)
      settings.SetValue("wire.selected.b", wire_selected_b)
      settings.SetValue("panel.back", panel_back)
      settings.SetValue("panel.fore", panel_fore)
      settings.SetValue("graph.back.fill", graph_back_fill)
      settings.SetValue("graph.back.outline", graph_back_outline)
      settings.SetValue("graph.back.inline", graph_back_inline)
      ' All the SetValue calls are collected first and written out in this single call at the end.
      settings.WritePersistentSettings()
    End Sub

    ''' <summary>The skin style of a palette.</summary>
    Public Function GetPalette(ByVal palette As GH_Palette, Optional ByVal selected As Boolean = False) As GH_PaletteStyle
      ' Only the normal standard style is checked. CreatePalettes assigns every palette in one
      ' pass, so a set normal style means the others were set in the same run.
      If palette_normal_standard Is Nothing Then LoadSkin()
      ' For example, GetPalette(GH_Palette.Warning, True) returns palette_warning_selected, while
      ' omitting the flag returns palette_warning_standard.
      Select Case palette
        Case GH_Palette.Hidden : Return If(selected, palette_hidden_selected, palette_hidden_standard)
        Case GH_Palette.Warning : Return If(selected, palette_warning_selected, palette_warning_standard)
        Case GH_Palette.Error : Return If(selected, palette_error_selected, palette_error_standard)
        Case GH_Palette.Black : Return If(selected, palette_black_selected, palette_black_standard)
        Case GH_Palette.White : Return If(selected, palette_white_selected, palette_white_standard)
        Case GH_Palette.Grey : Return If(selected, palette_grey_selected, palette_grey_standard)
        Case GH_Palette.Pink : Return If(selected, palette_pink_selected, palette_pink_standard)
        Case GH_Palette.Blue : Return If(selected, palette_blue_selected, palette_blue_standard)
        Case GH_Palette.Transparent : Return If(selected, palette_trans_selected, palette_trans_standard)
        ' Normal and every value not listed above land here and get the normal pair.
        Case Else : Return If(selected, palette_normal_selected, palette_normal_standard)
      End Select
    End Function

  End Module 'End of GH_Palette Support module
End Namespace
