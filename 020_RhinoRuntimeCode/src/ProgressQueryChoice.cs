namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Pairs a released ProgressQuery lock with its answer.
  /// </summary>
  public class ProgressQueryChoice<T> : IProgressQueryChoice
  {
    protected T m_choice;

    /// <summary>
    /// False only for the parameterless constructor, so a responder can tell "no answer" apart from
    /// an answer equal to default(T).
    /// </summary>
    public bool HasChoice { get; }

    public ProgressQueryChoice()
    {
      HasChoice = false;
      m_choice = default;
    }

    public ProgressQueryChoice(T choice)
    {
      HasChoice = true;
      m_choice = choice;
    }
  }
}
