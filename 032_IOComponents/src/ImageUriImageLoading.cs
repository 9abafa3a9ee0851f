/*
 * Defines three loading states with explicit values: None is 0, BusyLoading is 1 and
 * FinishedLoading is 2.
 */
namespace IOComponents
{
  public enum ImageUriImageLoading
  {
    None = 0,
    BusyLoading = 1,
    FinishedLoading = 2
  }

}
