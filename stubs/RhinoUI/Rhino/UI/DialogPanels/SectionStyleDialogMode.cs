// Stand-in for the host's modes of the section style dialog: a new style, or changes to one the document holds.
namespace Rhino.UI.DialogPanels
{
  public enum SectionStyleDialogMode { Add, Edit }
}
