using System;
using Eto.Forms;

namespace ValidationClient.UI.ViewModels.CommandHelpers
{
  /// <summary>A command that moves the wizard on to a step, made when the command runs.</summary>
  class PushStepCommand : Command
  {
    public PushStepCommand(BaseValidationStep from, Func<BaseValidationStep> next)
    {
      Executed += (sender, args) => from.Controller.Push(next());
    }
  }
}
