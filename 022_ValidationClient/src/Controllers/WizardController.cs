using System.Collections.Generic;
using Eto.Forms;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Views;

namespace ValidationClient.Controllers
{
  /// <summary>Moves the wizard between its steps: Push shows a step, Pop goes back one, Close ends the wizard.</summary>
  public class WizardController
  {
    readonly ValidationWizardForm m_form;
    readonly Stack<BaseValidationStep> m_steps = new Stack<BaseValidationStep>();

    public WizardController(ValidationWizardForm form)
    {
      m_form = form;
    }

    /// <summary>The step shown now.</summary>
    public BaseValidationStep Current
    {
      get { lock (m_steps) return m_steps.Count > 0 ? m_steps.Peek() : null; }
    }

    /// <summary>Whether there is a step to go back to.</summary>
    public bool CanPop
    {
      get { lock (m_steps) return m_steps.Count > 1; }
    }

    /// <summary>The content of the step shown now.</summary>
    public Control MainContent { get; private set; }

    public void Push(BaseValidationStep step)
    {
      if (step == null) return;
      lock (m_steps) m_steps.Push(step);
      Show(step);
    }

    /// <summary>Goes back to the step before this one (the first step stays).</summary>
    public void Pop()
    {
      BaseValidationStep step;
      lock (m_steps)
      {
        if (m_steps.Count < 2) return;
        m_steps.Pop();
        step = m_steps.Peek();
      }
      Show(step);
    }

    public void Close()
    {
      Application.Instance.Invoke(() => m_form.Close());
    }

    void Show(BaseValidationStep step)
    {
      Application.Instance.Invoke(() =>
      {
        MainContent = step.GetMainContent();
        m_form.ShowStep(step, MainContent);
      });
      step.OnShown();
    }
  }
}
