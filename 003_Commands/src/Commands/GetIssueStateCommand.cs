/*
 * Looks up an issue on a web service for the commit this build was made from, and prints the
 * issue's state to the command line. The request path joins the build's revision hash with the
 * issue id the user types, upper-cased. A non-OK status or a WebException prints one shared error
 * message and fails the command.
 */
using Rhino;
using Rhino.Commands;
using System;
using System.IO;
using System.Net;
using System.Text.Json;
using System.Collections.Generic;
using Rhino.UI;
using Rhino.Input;

namespace Commands.Commands
{
  public class GetIssueStateCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("GetIssueState");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var revision = RhinoApp.VersionControlRevision;
      // Without a revision the request path would lack its commit segment, so the command stops
      // before prompting for an id.
      if ( string.IsNullOrWhiteSpace(revision) )
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Error: No git commit hash set for this build", 1760));
        return Result.Failure;
      }

      var issueId = "";
      var rc = RhinoGet.GetString(Localization.LocalizeString("Issue Id", 361), false, ref issueId);
      if ( rc != Result.Success )
        return rc;
      issueId = issueId.ToUpperInvariant();
      var request = WebRequest.CreateHttp($"https://api.issuetracker.example/issues/committed/{revision}/{issueId}");
      var err = Localization.LocalizeString("Error occurred communicating with server", 384);
      try
      {
        using ( var response = request.GetResponse() as HttpWebResponse )
        {
          if ( response.StatusCode != HttpStatusCode.OK )
          {
            RhinoApp.WriteLine(err);
            return Result.Failure;
          }

          var streamReader = new StreamReader(response.GetResponseStream());
          var responseJson = streamReader.ReadToEnd();

          var responseObject = JsonSerializer.Deserialize<Dictionary<string, object>>(responseJson);
          // The reply must hold "id", "state" and "committed" keys, because the dictionary indexer
          // throws KeyNotFoundException for a missing key and only WebException is caught.
          RhinoApp.WriteLine(Localization.LocalizeString("{0} ({1}): git commit in this build = {2}", 437), responseObject["id"], responseObject["state"], responseObject["committed"]);
        }
      }
      catch ( WebException )
      {
        RhinoApp.WriteLine(err);
        return Result.Failure;
      }

      return Result.Success;
    }
  }
}
