// Stand-in for the host's ids of common localized captions.
namespace Rhino.UI
{
  public enum LocalizationStringEnum
  {
    AutoControlCaption
  }
}
