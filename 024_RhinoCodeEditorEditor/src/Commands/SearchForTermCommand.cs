/*
 * Sets the editor's active search criteria from criteria passed as command arguments.
 * Execute(SearchCriteria) installs the arguments through an ArgsProvider only for the duration of
 * a plain Execute call, and ExecuteWith reads them back through the explicit interface property.
 */
using Rhino.Runtime.Code.Text;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.search", null, Eto.Forms.Keys.None, true, false)]
internal sealed class SearchForTermCommand : WithCodeCommand, ICommandWithArgs<SearchForTermCommand.SearchCriteria>
{
  public readonly struct SearchCriteria(TextSearchCriteria criteria)
  {
    public TextSearchCriteria Criteria { get; } = criteria;
  }

  SearchCriteria? ICommandWithArgs<SearchCriteria>.Arguments { get; set; }

  public void Execute(SearchCriteria args)
  {
    using (new ArgsProvider<SearchCriteria>(this, args))
      Execute();
  }

  #region Initialization

  public SearchForTermCommand()
  {
    Title = Localization.LocalizeString("Search", 102);
    Description = Localization.LocalizeString("Search for given term in active script", 103);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce)
  {
    // Without arguments, for example after a plain Execute call, the active criteria stay
    // unchanged.
    if (((ICommandWithArgs<SearchCriteria>)this).Arguments is { } searchArgs)
    {
      var criteria = searchArgs.Criteria;
      rce.ActiveState.ActiveSearchCriteria = criteria;
    }
  }

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    // Debugging code also enables the command; the OR never removes enablement the base granted.
    Enabled |= rce.ActiveState.CurrentState == EditorState.DebuggingCode;
  }

  #endregion Methods
}
