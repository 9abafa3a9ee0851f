/*
 * Provides a command that opens a modal dialog listing a document's missing assets, and registers
 * three named callbacks that other code can invoke by string name. Each callback reads an unsigned
 * "docSerial" from its arguments, resolves the document by runtime serial number and writes its
 * results back into the same argument object. The callbacks share no state. They exist only once
 * this command object has been constructed, since registration happens in the constructor.
 */
using Rhino;
using Rhino.Commands;
using System;
using System.Linq;

namespace Commands.Commands.MissingAssets
{
  public class MissingAssetsCommand : Rhino.Commands.Command
  {
    public MissingAssetsCommand()
    {
      Rhino.Runtime.HostUtils.RegisterNamedCallback("Rhino.MissingAssets.DocumentHasMissingAssets", DocumentHasMissingAssets);
      Rhino.Runtime.HostUtils.RegisterNamedCallback("Rhino.MissingAssets.DocumentMissingAssetsInfo", DocumentMissingAssetsInfo);
      Rhino.Runtime.HostUtils.RegisterNamedCallback("Rhino.MissingAssets.OpenMissingAssetsUI", OpenMissingAssetsUI);
    }

    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("MissingAssets");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The dialog needs an interactive window, so batch runs end early with Result.Nothing.
      if (RhinoApp.IsRunningBatchMode)
      {
        RhinoApp.WriteLine(EnglishName + " needs a dialog, so it does nothing in a batch run.");
        return Result.Nothing;
      }

      using (var dlg = new MissingImagesDlg(doc.RuntimeSerialNumber, MissingImagesDlg.AssetReportFilter.MissingOnly, false))
      {
        // Closing the dialog with a false result gives Result.Nothing; otherwise the command
        // reports Success.
        if (!dlg.ShowModal(Rhino.UI.RhinoEtoApp.MainWindow))
          return Result.Nothing;
      }

      return Result.Success;
    }


    private static void OpenMissingAssetsUI(object sender, Rhino.Runtime.NamedParametersEventArgs args)
    {
      // A missing key, a zero serial or an unknown document leaves the arguments untouched, so the
      // caller gets no "UiReturnValue".
      if (args.TryGetUnsignedInt("docSerial", out uint docSerial) &&
        docSerial != 0)
      {
        var doc = RhinoDoc.FromRuntimeSerialNumber(docSerial);
        if (doc != null)
        {
          using (var dlg = new MissingImagesDlg(doc.RuntimeSerialNumber, MissingImagesDlg.AssetReportFilter.MissingOnly, false))
          {
            bool uiReturnValue = dlg.ShowModal(Rhino.UI.RhinoEtoApp.MainWindow);
            // The stored value is the negation of ShowModal, so a dialog returning true yields
            // false.
            args.Set("UiReturnValue", !uiReturnValue);
          }
        }
      }
    }

    private static void DocumentHasMissingAssets(object sender, Rhino.Runtime.NamedParametersEventArgs args)
    {
      // Starts false so that the result is still written when no document can be resolved.
      bool hasMissingAssets = false;

      if (args.TryGetUnsignedInt("docSerial", out uint docSerial) &&
        docSerial != 0)
      {
        var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerial);
        if (doc != null)
        {
          // Images, then fonts, then block definitions are checked, and each later check is
          // skipped once a missing asset is found.
          if (!hasMissingAssets)
            hasMissingAssets = MissingAssetsUtilities.HasMissingImageFiles(doc);

          if (!hasMissingAssets)
            hasMissingAssets = MissingAssetsUtilities.HasMissingFonts(doc);

          if (!hasMissingAssets)
            hasMissingAssets = MissingAssetsUtilities.HasMissingBlockDefinitions(doc);
        }
      }

      args.Set("hasMissingAssets", hasMissingAssets);
    }

    private static void DocumentMissingAssetsInfo(object sender, Rhino.Runtime.NamedParametersEventArgs args)
    {
      bool hasMissingAssets = false;
      string tooltip = "";

      if (args.TryGetUnsignedInt("docSerial", out uint docSerial) &&
        docSerial != 0)
      {
        var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerial);
        if (doc != null)
        {
          // All three kinds are counted in full, unlike the early-stopping check above, because
          // the tooltip reports each count.
          int missingBlockDefinitionCount = MissingAssetsUtilities.MissingBlockDefinitions(doc, true, null, false).Count();
          int missingFontCount = MissingAssetsUtilities.MissingFonts(doc, true, null, false).Count();
          int missingImageCount = MissingAssetsUtilities.MissingImagesCount(doc);

          // With 2 missing blocks, 0 fonts and 3 images, the tooltip is the header plus a block
          // line and an image line; the font line is skipped.
          if (missingBlockDefinitionCount + missingFontCount + missingImageCount > 0)
          {
            hasMissingAssets = true;
            tooltip = Rhino.UI.Localization.LocalizeString("The document has missing assets:\n", 3137);

            if (missingBlockDefinitionCount > 0)
              tooltip += string.Format(Rhino.UI.Localization.LocalizeString("{0} missing block definition(s)\n",3138), missingBlockDefinitionCount);

            if (missingFontCount > 0)
              tooltip += string.Format(Rhino.UI.Localization.LocalizeString("{0} missing font(s)\n",3139), missingFontCount);

            if (missingImageCount > 0)
              tooltip += string.Format(Rhino.UI.Localization.LocalizeString("{0} missing image file(s)",3140), missingImageCount);

            // Strips the newline left when the last line added is a block or font line, for
            // example when only fonts are missing.
            tooltip = tooltip.TrimEnd('\n');
          }
          else
          {
            tooltip = Rhino.UI.Localization.LocalizeString("No missing assets in the document.",3141);
          }
        }
      }

      // Both keys are always set; the tooltip stays empty when no document was resolved.
      args.Set("hasMissingAssets", hasMissingAssets);
      args.Set("tooltip", tooltip);
    }
  }
}
