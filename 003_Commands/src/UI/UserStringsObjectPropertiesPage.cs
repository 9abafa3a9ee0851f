/*
 * Adds an "Attribute User Text" page to object properties. The page is offered for every
 * selection. Its panel control is created only when first requested, and each later page update
 * reloads it with the current objects. The scripted properties path only points the user to other
 * commands.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Collections;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Dynamic;
using System.Reflection;

namespace Commands.UI
{
  class UserStringsObjectPropertiesPage: ObjectPropertiesPage
  {
    private readonly System.Reflection.Assembly m_asm = typeof(UserStringsObjectPropertiesPage).Assembly;

    // Note, we do not want to create the page control unless necessary.
    private UserStringsPanelControl m_page_control;

    public override string EnglishPageTitle => "Attribute User Text";

    public override string LocalPageTitle => Rhino.UI.Localization.LocalizeString("Attribute User Text", m_asm, 1266);

    public override string PageIconEmbeddedResourceString => Rhino.Resources.ResourceIds.AttributeUserTextIco;

    public override System.Drawing.Icon PageIcon(System.Drawing.Size sizeInPixels) =>
      Rhino.Resources.Assets.Rhino.SystemDrawing.Icons.TryGet(PageIconEmbeddedResourceString, sizeInPixels);

    /// <summary>
    /// Unlike the document page, this control gets no document here; it is filled with objects
    /// later through UpdatePage.
    /// </summary>
    public override object PageControl => m_page_control ?? (m_page_control = new UserStringsPanelControl());

    public override bool ShouldDisplay(ObjectPropertiesPageEventArgs args) => true;

    /// <summary>
    /// Writes the message to the command line and shows it in a box, yet still returns Success
    /// rather than a failure result.
    /// </summary>
    public override Rhino.Commands.Result RunScript(ObjectPropertiesPageEventArgs e)
    {
      var msg = Rhino.UI.Localization.LocalizeString("This option is not supported in -Properties. Please use the SetUserText and GetUserText commands.", 1585);
      RhinoApp.WriteLine(msg);
      Eto.Forms.MessageBox.Show(Rhino.UI.RhinoEtoApp.MainWindow, msg);
      return Result.Success;
    }

    public override void UpdatePage(ObjectPropertiesPageEventArgs args)
    {
      // Before the control is first requested, updates are skipped.
      m_page_control?.InitializeControls(args.Objects);
    }
  }
}
