using System;
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.Input;

namespace Commands.TestCommands
{
  /// <summary>
  /// Testing command for the native Getting Started web view.
  /// </summary>
  [CommandStyle(Style.ScriptRunner)]
  public class TestGettingStarted : Command
  {
    public TestGettingStarted()
    {
      // Keeps the latest constructed instance reachable from other code through the static
      // property.
      Instance = this;
    }

    public static TestGettingStarted Instance { get; private set; }

    public override string EnglishName => "TestGettingStarted";

    /// <summary>
    /// Setting that holds the last visited URL of the Getting Started page.
    /// Including this key will cause Getting Started to show the last URL the
    /// next time the user opens it in interactive mode.
    /// </summary>
    const string LastUrlKey = @"GettingStartedLastUrl";

    /// <summary>
    /// Setting that tracks whether we should show Getting Started in interactive mode.
    /// </summary>
    const string DoNotShowKey = @"GettingStartedDoNotShow";

    /// <summary>
    /// Setting that holds the "home" URL that "Getting Started" will continue to return to.
    /// Remove this key or set it to an empty string to return to the default URL.
    /// </summary>
    const string UrlKey = @"GettingStartedUrl";

    /// <summary>
    /// Default URL for "Getting Started".
    /// </summary>
    const string DefaultUrl = @"https://guide.example/docs/guides/user-guide/";

    /// <summary>
    /// Currently open Getting Started form if any
    /// </summary>
    GettingStartedForm Form { get; set; }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Interactive runs only show the page; the option loop runs only in scripted mode.
      if (RunMode.Interactive == mode)
      {
        // Show Getting Started only.
        ShowForm();
        return Rhino.Commands.Result.Success;
      }

      var go = new GetOption();
      go.AcceptNothing(true);
      while (true)
      {
        bool showing = null != Form;
        go.SetCommandPrompt(showing ? "Getting Started is on. New value" : "Getting Started is off. New value");
        // Options are rebuilt each pass so the prompt reflects whether the form is currently open.
        go.ClearCommandOptions();

        int onIndex = go.AddOption("On");
        int offIndex = go.AddOption("Off");
        int toggleIndex = go.AddOption("Toggle");
        int resetIndex = go.AddOption("Reset");
        int urlIndex = go.AddOption("Url");

        var result = go.Get();
        if (result == GetResult.Option)
        {
          var option = go.Option();

          if (null == option)
            return Rhino.Commands.Result.Failure;

          if (option.Index == onIndex)
            ShowForm();
          else if (option.Index == offIndex)
            CloseForm();
          else if (option.Index == toggleIndex)
          {
            if (null != Form)
              CloseForm();
            else
              ShowForm();
          }
          else if (option.Index == resetIndex)
          {
            // Clearing the remembered page makes the next open start at the home URL.
            Settings.SetString(LastUrlKey, string.Empty);
            Settings.SetBool(DoNotShowKey, false);
            RhinoApp.WriteLine("Getting Started: remembered page and \"do not show\" flag cleared.");
          }
          else if (option.Index == urlIndex)
          {
            // A cancelled or failed URL prompt ends the loop and the command returns Cancel.
            if (!GetHomeUrl())
              break;
          }
        }
        else if (result == GetResult.Nothing)
        {
          // Pressing Enter with no option ends the command with success.
          return Rhino.Commands.Result.Success;
        }
        else
        {
          break;
        }
      }
      return Rhino.Commands.Result.Cancel;
    }

    /// <summary>
    /// Input "home" URL, where the Getting Started page returns to when user click "Reset" button.
    /// </summary>
    /// <returns>
    /// true to continue loop, false to exit loop
    /// </returns>
    bool GetHomeUrl()
    {
      string url = Settings.GetString(UrlKey, DefaultUrl);
      using (var gs = new Rhino.Input.Custom.GetString())
      {
        gs.SetCommandPrompt("Home page URL");
        gs.SetDefaultString(url);
        gs.AcceptNothing(true);
        int option_index = gs.AddOption("Default");
        var input_rc = gs.Get();
        // An empty entry keeps the current home URL.
        if ( input_rc == GetResult.Nothing)
          return true;
        string str;
        if (input_rc == GetResult.Option && gs.OptionIndex() == option_index)
          str = DefaultUrl;
        else if (input_rc == GetResult.String)
          str = gs.StringResult().Trim();
        else
          return false;

        // An unchanged value writes nothing and keeps the remembered page.
        if (str == url)
          return true;

        // A relative or malformed value is reported and ignored, and the option loop continues.
        if (!System.Uri.TryCreate(str, System.UriKind.Absolute, out _))
        {
          RhinoApp.WriteLine($"Getting Started: \"{str}\" is not an absolute URL.");
          return true;
        }

        // The default is stored by deleting the key, so reading it later falls back to DefaultUrl.
        if (str == DefaultUrl)
          Settings.DeleteItem(UrlKey);
        else
          Settings.SetString(UrlKey, str);

        // Clears the remembered page so the new home is shown on the next open.
        Settings.SetString(LastUrlKey, string.Empty);

        // An open form moves to the new home at once.
        Form?.ChangeHome(str);

        RhinoApp.WriteLine($"Getting Started: home page is now {str}");
      }

      return true;
    }

    void ShowForm()
    {
      // Only one form exists at a time; another request brings the open one forward.
      if (null != Form)
      {
        Form.Present();
        return;
      }

      var url = Settings.GetString(UrlKey, DefaultUrl);
      // A blank home URL skips the internet check.
      if (!string.IsNullOrWhiteSpace(url))
      {
        if (!RhinoApp.IsInternetAccessAllowed)
        {
          RhinoApp.WriteLine("Unable to show Getting Started. Internet access is disabled.");
          return;
        }
      }

      Form = new GettingStartedForm(Settings, LastUrlKey, DoNotShowKey, url);

      Form.Closed += OnFormClosed;
      Form.Show();
    }

    void CloseForm()
    {
      Form?.Close();
    }

    void OnFormClosed(object sender, EventArgs args)
    {
      // Detaches, disposes and clears Form so the next ShowForm creates a new form.
      Form.Closed -= OnFormClosed;
      Form.Dispose();
      Form = null;
    }
  }
}
