// Stand-in for the host's native list of the sections of an options file (the order is the file's).
public enum ImportOptionsSections
{
  AdvDisplay = 0,
  Aliases = 1,
  Appearance = 2,
  ChooseOneObject = 3,
  CPMenu = 4,
  CursorTooltip = 5,
  Display = 6,
  File = 7,
  General = 8,
  Grid = 9,
  ModelingAids = 10,
  Mouse = 11,
  NeverRepeat = 12,
  ObjMenu = 13,
  SearchPaths = 14,
  Shortcuts = 15,
  SmartTrack = 16,
  View = 17,
  ViewMenu = 18,
  ToolPaletteSettings = 19,
  num_options_sections = 20
}
