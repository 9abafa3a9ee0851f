/*
 * Answers progress queries without asking anyone, and offers matching synchronous and Task-based
 * paths. QueryChoice and QueryChoiceAsync dispatch by query type: yes/no queries and option
 * queries go to their own virtual Ask methods, which by default return the query's preferred
 * (default) choice. Any other query type gets the shared empty choice. Subclasses override the Ask
 * methods to prompt a user instead.
 */
using System;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// A thread-safe base implementation of a IProgressQueryResponder.
  /// </summary>
  public class ProgressQueryResponder : IProgressQueryResponder, IProgressQueryResponderAsync
  {
    /// <summary>
    /// Uses the parameterless base constructor, so HasChoice is false, which marks "no answer" for
    /// unhandled query types.
    /// </summary>
    protected sealed class EmptyQueryChoice : ProgressQueryChoice<object> { }
    /// <summary>
    /// A single static instance is shared by all responders and both the sync and async paths,
    /// since it carries no state.
    /// </summary>
    protected static EmptyQueryChoice s_emptyChoice = new EmptyQueryChoice();

    #region IProgressQueryResponder

    public virtual IProgressQueryChoice QueryChoice(IProgressQuery query)
    {
      switch (query)
      {
        case QueryYesNo yesNoQuery: return AskYesNoQuestion(yesNoQuery);
        case QueryOptions choiceQuery: return AskChoiceQuestion(choiceQuery);
      }

      return s_emptyChoice;
    }

    public virtual IProgressQueryChoice AskYesNoQuestion(QueryYesNo yesNoQuery)
    {
      return yesNoQuery.GetPreferredChoice();
    }

    public virtual IProgressQueryChoice AskChoiceQuestion(QueryOptions choiceQuery)
    {
      return choiceQuery.GetPreferredChoice();
    }

    #endregion IProgressQueryResponder

    #region IProgressQueryResponderAsync

    public virtual async Task<IProgressQueryChoice> QueryChoiceAsync(IProgressQuery query)
    {
      switch (query)
      {
        case QueryYesNo yesNoQuery: return await AskYesNoQuestionAsync(yesNoQuery);
        case QueryOptions choiceQuery: return await AskChoiceQuestionAsync(choiceQuery);
      }

      return s_emptyChoice;
    }

    public virtual Task<IProgressQueryChoice> AskYesNoQuestionAsync(QueryYesNo yesNoQuery)
    {
      // Completes synchronously; the default choice is known at once, so no work is scheduled.
      return Task.FromResult(yesNoQuery.GetPreferredChoice());
    }

    public virtual Task<IProgressQueryChoice> AskChoiceQuestionAsync(QueryOptions choiceQuery)
    {
      return Task.FromResult(choiceQuery.GetPreferredChoice());
    }

    #endregion IProgressQueryResponderAsync
  }
}
