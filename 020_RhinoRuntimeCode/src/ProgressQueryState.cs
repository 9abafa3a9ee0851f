using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Mid-progress stateful query that can pause for and accept an answer asynchronously.
  /// </summary>
  public abstract class ProgressQuery<TChoice> : ProgressState, IProgressQuery where TChoice : IProgressQueryChoice
  {
    protected readonly ProgressQueryLock<TChoice> m_lock;
    protected TChoice m_defaultChoice;

    /// <summary>
    /// Starts as the default choice, so reading it before any answer yields the default rather than
    /// null.
    /// </summary>
    public TChoice Choice { get; private set; }
    public bool IsWaiting => m_lock.IsWaiting;

    public ProgressQuery(ProgressQueryLock<TChoice> stateLock, float progress, string message, TChoice defaultChoice) : base(progress, message)
    {
      // Checked here because IsWaiting, Wait and Continue all dereference the lock without further
      // checks.
      if (stateLock == null)
        throw new ArgumentNullException(nameof(stateLock));

      m_lock = stateLock;
      m_defaultChoice = defaultChoice;
      Choice = m_defaultChoice;
    }

    /// <summary>
    /// Retrieves the default query choice for the query.
    /// </summary>
    /// <returns>The default choice of type <typeparamref name="TChoice"/>.</returns>
    public IProgressQueryChoice GetPreferredChoice()
    {
      return m_defaultChoice;
    }

    /// <summary>
    /// Waits on the lock for an answer.
    /// </summary>
    public virtual void Wait()
    {
      m_lock.Wait();
    }

    /// <summary>
    /// Queues this query's answer as the default choice and resumes execution of the release lock.
    /// </summary>
    public virtual void Continue()
    {
      // Used when nobody answers, e.g. the responder declined, so the query still resumes with its
      // default.
      Continue(m_defaultChoice);
    }

    /// <summary>
    /// A choice of any other type is silently ignored: Choice stays unchanged and the lock is not
    /// released, so a waiting thread stays blocked.
    /// </summary>
    void IProgressQuery.Continue(IProgressQueryChoice choice)
    {
      if (choice is TChoice tChoice)
        Continue(tChoice);
    }

    public virtual void Continue(TChoice choice)
    {
      // Stored before releasing the lock so the resumed thread sees the new Choice.
      Choice = choice;
      m_lock.Continue(Choice);
    }
  }

  /// <summary>
  /// Choice holding the index of the selected option.
  /// </summary>
  public class QueryOptionsChoice : ProgressQueryChoice<int>
  {
    public QueryOptionsChoice(int choice) : base(choice) { }
  }

  /// <summary>
  /// Set of choices to query async.
  /// </summary>
  public class QueryOptions : ProgressQuery<QueryOptionsChoice>
  {
    /// <summary>
    /// Duplicate option strings collapse into one entry, while the choice is an index; an index
    /// into the original array may not match positions here.
    /// </summary>
    protected readonly HashSet<string> m_options;

    public QueryOptions(string message, string[] choices, QueryOptionsChoice defaultChoice, float progress = 0f)
      : base(new ProgressQueryLockWithManualReset<QueryOptionsChoice>(), progress, message, defaultChoice)
    {
      // Throws ArgumentNullException if choices is null.
      m_options = new HashSet<string>(choices); 
    }

    public QueryOptions(string message, string[] choices, QueryOptionsChoice defaultChoice, Action<QueryOptionsChoice> onContinueAction, float progress = 0f)
      : base(new ProgressQueryLockWithDelegate<QueryOptionsChoice>(onContinueAction), progress, message, defaultChoice)
    {
      m_options = new HashSet<string>(choices);
    }
  }

  /// <summary>
  /// Returns the answer to the yes/no question posed during ProgressReport polling.
  /// </summary>
  public class QueryChoiceYesNo : ProgressQueryChoice<bool>
  {
    public bool IsYes => m_choice;

    public QueryChoiceYesNo(bool choice) : base(choice) { }

    /// <summary>
    /// Single shared instance used as the default answer by the QueryYesNo constructors without an
    /// explicit default.
    /// </summary>
    public static QueryChoiceYesNo Yes { get; } = new QueryChoiceYesNo(true);
  }

  /// <summary>
  /// Yes/No question posed async during ProgressReport, defaults to Yes.
  /// </summary>
  public class QueryYesNo : ProgressQuery<QueryChoiceYesNo>
  {
    /// <summary>
    /// Blocks the waiting thread on a manual reset event; the overloads taking an action resume
    /// through the callback instead.
    /// </summary>
    public QueryYesNo(string message, float progress = 0)
      : base(new ProgressQueryLockWithManualReset<QueryChoiceYesNo>(), progress, message, QueryChoiceYesNo.Yes)
    { }

    public QueryYesNo(string message, Action<QueryChoiceYesNo> onContinueAction, float progress = 0)
      : base(new ProgressQueryLockWithDelegate<QueryChoiceYesNo>(onContinueAction), progress, message, QueryChoiceYesNo.Yes)
    { }

    public QueryYesNo(string message, QueryChoiceYesNo defaultChoice, float progress = 0)
      : base(new ProgressQueryLockWithManualReset<QueryChoiceYesNo>(), progress, message, defaultChoice)
    { }

    public QueryYesNo(string message, QueryChoiceYesNo defaultChoice, Action<QueryChoiceYesNo> onContinueAction, float progress = 0)
      : base(new ProgressQueryLockWithDelegate<QueryChoiceYesNo>(onContinueAction), progress, message, defaultChoice)
    { }
  }
}
