/*
 * Holds whether the patch dialog's UV and tolerance sections are expanded; both start collapsed.
 */
namespace Commands.Commands.Patch;

internal class PatchDialogState()
{
  public bool UVSectionExpanded { get; set; } = false;
  public bool ToleranceSectionExpanded { get; set; } = false;
}
