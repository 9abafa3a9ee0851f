/*
 * Names two versions, v0 and v1, whose underlying values are 0 and 1.
 */
namespace TelteRa.CloudZoo
{
  public enum CloudZooVersion
  {
    v0,
    v1,
  }
}
