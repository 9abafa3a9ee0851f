/*
 * Shows a modal question and returns the button that closed it as a YesNoResult. Yes and No are
 * always shown; Yes to All, No to All and Cancel are optional. Each button closes the dialog with
 * its own value. If the dialog is closed any other way, it keeps the value set at construction:
 * Cancel when a Cancel button is offered and No otherwise. Show does it all in one call: it builds
 * the dialog with the icon, runs it modally over the parent, and disposes it after reading Result.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using System;

namespace Commands.UI.AnnotationStyles
{
  internal class YesNoDialog : Dialog<YesNoResult>
  {
    /// <summary>
    /// Both flags default to true, so a plain call offers all five buttons.
    /// </summary>
    public static YesNoResult Show(Control parent, string message, string caption, bool includeAll=true, bool includeCancel=true)
    {
      using (var dlg = new YesNoDialog(message, caption, includeAll, includeCancel))
      {
        dlg.ShowModal(parent);
        return dlg.Result;
      }
    }


    public YesNoDialog(string message, string caption, bool includeAll, bool includeCancel, bool includeIcon=true)
    {
      Result = includeCancel ? YesNoResult.Cancel : YesNoResult.No;
      Resizable = false;
      Title = caption;

      YesButton = new Button { Text = Rhino.UI.Localization.LocalizeString("Yes", 1136) };
      YesButton.Click += (sender, args) => Close(YesNoResult.Yes);

      YesToAllButton = new Button { Text = Rhino.UI.Localization.LocalizeString("Yes to All", 1137) };
      YesToAllButton.Click += (sender, args) => Close(YesNoResult.YesToAll);

      NoButton = new Button { Text = Rhino.UI.Localization.LocalizeString("No", 1138) };
      NoButton.Click += (sender, args) => Close(YesNoResult.No);

      NoToAllButton = new Button { Text = Rhino.UI.Localization.LocalizeString("No to All", 1139) };
      NoToAllButton.Click += (sender, args) => Close(YesNoResult.NoToAll);

      CancelButton = new Button { Text = Rhino.UI.Localization.LocalizeString("Cancel", 1140) };
      CancelButton.Click += (sender, args) => Close(YesNoResult.Cancel);

      var buttonRow = new StackLayout
      {
        Padding = 0,
        Spacing = StandardLayout.Spacing.Width,
        Orientation = Orientation.Horizontal,
        Items = { null /* layout spacer */, YesButton }
      };
      // Buttons are added in the order Yes, Yes to All, No, No to All, Cancel. The All buttons
      // appear only with includeAll and Cancel only with includeCancel; with both false only Yes
      // and No remain.
      if (includeAll)
        buttonRow.Items.Add(YesToAllButton);
      buttonRow.Items.Add(NoButton);

      if (includeAll)
        buttonRow.Items.Add(NoToAllButton);

      if (includeCancel)
        buttonRow.Items.Add(CancelButton);

      var messageLabel = new Label { Text = message, Wrap = WrapMode.Word };

      // Pressing Enter picks No, not Yes.
      DefaultButton = NoButton;

      TableRow contentTableRow;
      TableRow buttonTableRow;

      // With an icon, the button row gets an empty first cell, so the buttons line up under the
      // message instead of under the icon.
      if (includeIcon)
      {
        var titleIcon = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.QuestionPng);
        // The icon cell is not scaled, so any extra width goes to the wrapping message label.
        contentTableRow = new TableRow(new TableCell(titleIcon, false), messageLabel);
        buttonTableRow = new TableRow(null, buttonRow);
      }
      else
      {
        contentTableRow = new TableRow(messageLabel);
        buttonTableRow = new TableRow(buttonRow);
      }
      Content = new TableLayout
      {
        Padding = StandardLayout.Padding,
        Spacing = new Eto.Drawing.Size(10, 10),
        Rows =
        {
          contentTableRow,
          buttonTableRow
        }
      };
    }

    public Button YesButton { get; }

    public Button YesToAllButton { get; }

    public Button NoButton { get; }

    public Button NoToAllButton { get; }

    public Button CancelButton { get; }

    private void OnClickYes(object sender, EventArgs args)
    {
      Close(YesNoResult.Yes);
    }

    private void OnClickYesToAll(object sender, EventArgs args)
    {
      Close(YesNoResult.YesToAll);
    }

    private void OnClickNo(object sender, EventArgs args)
    {
      Close(YesNoResult.No);
    }

    private void OnClickNoToAll(object sender, EventArgs args)
    {
      Close(YesNoResult.NoToAll);
    }

    private void OnClickCancel(object sender, EventArgs args)
    {
      Close(YesNoResult.Cancel);
    }
  }
}
