/*
 * Defines a hidden test command that asks on the command line which mesh settings page style to
 * show, then opens the mesh settings page in a semi-modal dialog. Each option picked updates the
 * style and the starting meshing parameters, then prompts again. Any other answer ends the prompt,
 * and the dialog opens with the last choice.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;
using Rhino.UI.Internal.MeshingUI;

namespace Commands.Commands.NewEtoMeshDialog
{
  [CommandStyle(Style.Hidden)]
  public class NewEtoMeshDialogCommand : Command
  {
    public NewEtoMeshDialogCommand()
    {
      Instance = this;
    }
    ///<summary>The only instance of the NewEtoMeshDialogCommand command.</summary>
    public static NewEtoMeshDialogCommand Instance { get; private set; }

    public NewEtoMeshDialogCommand Panel { get; set; }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => LOC.COMMANDNAME("TestNewEtoMeshStylesDialog");

    /// <summary>
    /// Stored on the command instance, so the chosen style carries over between runs. The prompt's
    /// default shows the current style.
    /// </summary>
    private PageStyle m_ps;

    protected Rhino.Commands.Result RunCommandLine(bool bVisible)
    {
      return Rhino.Commands.Result.Success;
    }


    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetOption getSection = new GetOption();
      int optionPropertyIndex = getSection.AddOption("Properties");
      int optionMeshIndex = getSection.AddOption("Mesh");
      int optionSTLIndex = getSection.AddOption("STL");
      int optionAnalysisIndex = getSection.AddOption("Analysis");
      int optionParamsOnlyIndex = getSection.AddOption("ParamsOnly");

      GetResult get_rc = GetResult.Option;
      MeshingParameters mp = MeshingParameters.Default;

      // The loop repeats only while an option is picked. Enter or cancel leaves the loop, and the
      // dialog is still shown.
      while (get_rc == GetResult.Option)
      {
        getSection.SetCommandPromptDefault(m_ps.ToString());
        get_rc = getSection.Get();
        if (get_rc == GetResult.Option)
        {
          int option_index = getSection.OptionIndex();
          if (optionPropertyIndex == option_index)
          {
            m_ps = PageStyle.Document;
            mp = doc.GetCurrentMeshingParameters();
          }
          else if (optionMeshIndex  == option_index)
          {
            m_ps = PageStyle.Custom;
            mp = MeshingParameters.Default;
          }
          else if (optionSTLIndex == option_index)
          {
            // STL and ParamsOnly keep whichever parameters were last set. Picking Analysis then
            // STL, for example, keeps the analysis meshing parameters.
            m_ps = PageStyle.STL;
          }
          else if (optionAnalysisIndex == option_index)
          {
            m_ps = PageStyle.Analysis;
            mp = doc.GetAnalysisMeshingParameters();
          }
          else if (optionParamsOnlyIndex == option_index)
          {
            m_ps = PageStyle.ParamsOnly;
          }
        }
      }

      MeshSettingsViewModel vm = new MeshSettingsViewModel(doc.RuntimeSerialNumber, m_ps, mp, 0, 0);
      MeshSettingsPage elem = new MeshSettingsPage(vm);
      using (var dlg = new CommandDialog())
      {
        dlg.AutoSize = true;
        dlg.Title = Localization.LocalizeString("", 2265);
        dlg.SetPositionType(elem.GetType());
        dlg.Content = elem;

        // The document is looked up again by its runtime serial number, and the dialog is owned by
        // Rhino's main window.
        dlg.ShowSemiModal(RhinoDoc.FromRuntimeSerialNumber(doc.RuntimeSerialNumber), RhinoEtoApp.MainWindowForOwner);

      }

      return Rhino.Commands.Result.Success;
    }
  }
}
