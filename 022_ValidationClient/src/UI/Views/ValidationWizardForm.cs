/*
 * Hosts the licence wizard: the form creates the model's controller, which calls ShowStep to put a
 * step's title and content on screen. Back, Next and link clicks go to the current step, which
 * decides whether the controller pops or pushes. The form listens to the shown step's property
 * changes and refreshes the title and buttons from it.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using ValidationClient.Controllers;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.UI.Views
{
  /// <summary>The wizard's window: the step's title and content, a link, and Back, Next and Cancel. It opens at the model's InitialStep.</summary>
  public class ValidationWizardForm : Dialog
  {
    readonly LicenseUiModel m_model;
    readonly Label m_title = new Label();
    readonly Panel m_content = new Panel();
    BaseValidationStep m_step;

    public ValidationWizardForm(LicenseUiModel uiModel)
    {
      m_model = uiModel;
      // The controller must exist before Shown pushes the first step.
      uiModel.Controller = new WizardController(this);
      Title = Rhino.UI.Localization.LocalizeString("License Manager", 492);
      ClientSize = new Size(600, 520);
      Resizable = false;

      LinkButton = new LinkButton();
      BackButton = new Button();
      NextButton = new Button();
      CancelButton = new Button { Text = Rhino.UI.Localization.LocalizeString("Cancel", 607) };
      LinkButton.Click += (s, e) => m_step?.OnLinkClicked();
      BackButton.Click += (s, e) =>
      {
        if (m_step != null && m_step.OnBackButtonClicked()) uiModel.Controller.Pop();
      };
      NextButton.Click += (s, e) =>
      {
        // Next moves on only when the step accepts the click, and a null next step keeps the
        // current one on screen.
        if (m_step == null || !m_step.OnNextButtonClicked()) return;
        var next = m_step.GetNextStep();
        if (next != null) uiModel.Controller.Push(next);
      };
      CancelButton.Click += (s, e) => Close();
      AbortButton = CancelButton;
      DefaultButton = NextButton;

      var buttons = new TableLayout { Spacing = new Size(8, 8), Rows = { new TableRow(LinkButton, null, BackButton, NextButton, CancelButton) } };
      Content = new TableLayout
      {
        Padding = new Padding(12),
        Spacing = new Size(8, 8),
        Rows = { m_title, new TableRow(m_content) { ScaleHeight = true }, buttons }
      };
      Shown += (s, e) =>
      {
        // Pushing only when nothing is shown yet stops a second Shown from stacking the initial
        // step twice.
        if (uiModel.Controller.Current == null) uiModel.Controller.Push(uiModel.InitialStep);
      };
    }

    public LinkButton LinkButton { get; }
    public Button BackButton { get; }
    public Button NextButton { get; }
    public Button CancelButton { get; }

    /// <summary>Shows a step (called by the controller).</summary>
    internal void ShowStep(BaseValidationStep step, Control content)
    {
      // Unhooking the previous step stops its later changes from rewriting the new step's title
      // and buttons.
      if (m_step != null) m_step.PropertyChanged -= StepChanged;
      m_step = step;
      step.PropertyChanged += StepChanged;
      if (content != null) content.DataContext = step;
      m_content.Content = content;
      UpdateStep();
    }

    /// <summary>
    /// Invoke runs the refresh on the UI thread, since a step may raise its changes from another
    /// thread.
    /// </summary>
    void StepChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e) => Application.Instance.Invoke(UpdateStep);

    void UpdateStep()
    {
      m_title.Text = m_step.Title;
      LinkButton.Text = m_step.LinkText;
      // Each button is hidden when its text is null or empty, so a step without LinkText shows no
      // link.
      LinkButton.Visible = !string.IsNullOrEmpty(m_step.LinkText);
      BackButton.Text = m_step.BackButtonText;
      BackButton.Visible = !string.IsNullOrEmpty(m_step.BackButtonText);
      NextButton.Text = m_step.NextButtonText;
      NextButton.Visible = !string.IsNullOrEmpty(m_step.NextButtonText);
    }
  }
}
