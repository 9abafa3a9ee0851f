/*
 * Works on a duplicate of the document's render settings, changes background, ground plane,
 * skylight, dithering, linear workflow, render channels and sun values on it, and writes the whole
 * copy back at the end. No change reaches the document until that final assignment.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestDocRsSetters : Command
  {
    public override string EnglishName => nameof(TestDocRsSetters);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rs = doc.RenderSettings.Duplicate();
      rs.BackgroundColorTop = System.Drawing.Color.Red;
      rs.BackgroundStyle = BackgroundStyle.Gradient;
      // Reads the current reflection-environment override flag so that the next line can flip it;
      // each run toggles it.
      var current = rs.RenderEnvironmentOverride(RenderSettings.EnvironmentUsage.Reflection);
      rs.SetRenderEnvironmentOverride(RenderSettings.EnvironmentUsage.Reflection, (!current));
      rs.GroundPlane.Enabled = true;
      rs.GroundPlane.ShowUnderside = true;
      // Automatic altitude is switched off before an explicit altitude of 77.3 is set.
      rs.GroundPlane.AutoAltitude = false;
      rs.GroundPlane.Altitude = 77.3;
      rs.GroundPlane.ShadowOnly = false;
      rs.GroundPlane.TextureOffsetLocked = true;
      rs.GroundPlane.TextureOffset = new Vector2d(1.2, 3.4);
      rs.GroundPlane.TextureSizeLocked = false;
      rs.GroundPlane.TextureSize = new Vector2d(5.6, 7.8);
      rs.GroundPlane.TextureRotation = 45;
      rs.Skylight.Enabled = false;
      rs.Skylight.ShadowIntensity = 4.5;
      rs.Dithering.Enabled = true;
      rs.Dithering.Method = Dithering.Methods.FloydSteinberg;
      rs.LinearWorkflow.PreProcessColors = true;
      rs.LinearWorkflow.PostProcessFrameBuffer = true;
      rs.LinearWorkflow.PostProcessGammaOn = true;
      rs.LinearWorkflow.PostProcessGamma = 1.9f;
      // With the mode set to Custom, the custom channel list holds exactly one entry: the
      // tangent-space normal map channel.
      rs.RenderChannels.Mode = RenderChannels.Modes.Custom;
      var channelIds = new System.Collections.Generic.List<System.Guid>();
      channelIds.Add(RenderWindow.ChannelId(RenderWindow.StandardChannels.NormalMapTangent));
      rs.RenderChannels.CustomList = channelIds.ToArray();
      // The previous accuracy is read before it is raised to Maximum.
      var accuracy = rs.Sun.Accuracy;
      rs.Sun.Accuracy = Sun.Accuracies.Maximum;

      {
        //  SetDateTime and GetDateTime.
        var sun = rs.Sun;
        {
          // These blocks only compute hours from DateTime values and discard them. A noon UTC
          // value has Hour 12, and on a machine two hours ahead of UTC its ToLocalTime gives Hour
          // 14.
          var dtz = new System.DateTime(2023, 6, 14, 12, 0, 0, System.DateTimeKind.Utc);

          var x = dtz.Hour;
        }
        {
          // Zero ticks is the earliest DateTime, at hour 0. .NET clamps a local or universal
          // conversion that would fall before it, so no exception is thrown.
          var dtz = new System.DateTime(0, System.DateTimeKind.Utc);

          var x = dtz.Hour;
          {
            var y = dtz.ToLocalTime();

            x = y.Hour;
          }
          {
            var y = new System.DateTime(0, System.DateTimeKind.Local);

            x = y.Hour;

            dtz = y.ToUniversalTime();

            x = dtz.Hour;
          }
        }
        {
          var dtl = new System.DateTime(2023, 6, 14, 12, 0, 0, System.DateTimeKind.Local);

          var x = dtl.Hour;

          var dtz = dtl.ToUniversalTime();

          x = dtz.Hour;
        }
        {
          var dtz = new System.DateTime(2023, 6, 14, 12, 0, 0, System.DateTimeKind.Utc);

          var x = dtz.Hour;
          {
            var local = dtz.ToLocalTime();

            x = local.Hour;
          }
        }

        // The sun's time zone (+2), daylight-saving flag and location are fixed before the Local
        // and Utc round trips below.
        sun.DaylightSavingOn = false;
        sun.TimeZone = 2;
        sun.Latitude = 61.0;
        sun.Longitude = 22.0;

        {
          var dtl = new System.DateTime(2023, 6, 14, 12, 0, 0, System.DateTimeKind.Utc);

          // The same UTC value is stored once as Local and once as Utc. The values read back are
          // not used.
          sun.SetDateTime(dtl, System.DateTimeKind.Local);
          sun.GetDateTime(System.DateTimeKind.Local);
          sun.GetDateTime(System.DateTimeKind.Utc);

          sun.SetDateTime(dtl, System.DateTimeKind.Utc);
          sun.GetDateTime(System.DateTimeKind.Utc);
          sun.GetDateTime(System.DateTimeKind.Local);
        }

        sun.Enabled = true;
      }

      // Assigning the duplicate is what applies every setter above to the document.
      doc.RenderSettings = rs;
      return Result.Success;
    }
  }
}
