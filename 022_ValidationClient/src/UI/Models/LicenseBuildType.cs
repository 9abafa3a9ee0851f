namespace ValidationClient.UI.Models
{
  /// <summary>The kind of licence: a bought one, an evaluation, and so on.</summary>
  public enum LicenseBuildType
  {
    Unspecified,
    Release,
    Evaluation,
    Beta,
    NotForResale,
    Educational,
  }
}
