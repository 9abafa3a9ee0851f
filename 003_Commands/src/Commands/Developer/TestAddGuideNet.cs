/*
 * Lets the user place guide lines by picking a base point and a direction again and again, until
 * the pick ends with anything but success. CGuides is a list of guides. It is loaded from the
 * document's string table before picking starts and written back after each new guide.
 * DrawGuidesConduit holds the same list instance, so it draws every guide added during the loop as
 * a faded inference line. Only guides whose stored active space matches the document's current one
 * are drawn.
 */
using System;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using System.Linq;
using System.Collections.Generic;

namespace Commands.Commands.Developer
{
   [CommandStyle(Style.Hidden)]
   public class TestAddGuideNet : Command
   {
      public override string EnglishName
      {
         get { return "TestAddGuideNet"; }
      }
      protected override Result RunCommand(RhinoDoc doc, RunMode mode)
      {
         // SmartTrack is switched on by reading the whole current settings state, setting its flag
         // and writing the state back.
         if (!Rhino.ApplicationSettings.SmartTrackSettings.UseSmartTrack)
         {
            Rhino.ApplicationSettings.SmartTrackSettingsState state = Rhino.ApplicationSettings.SmartTrackSettings.GetCurrentState();
            state.UseSmartTrack = true;
            Rhino.ApplicationSettings.SmartTrackSettings.UpdateFromState(state);
         }

         Result rc = Result.Nothing;
         GetLine getLine = new GetLine();
         Line line;

         getLine.FirstPointPrompt = "Guide base point";
         getLine.SecondPointPrompt = "Guide direction";

         CGuides guides = new CGuides();
         guides.FromDoc(doc);

         // The conduit keeps a reference to this same list, so guides added later show up on the
         // next redraw without being handed over again.
         DrawGuidesConduit drawGuidesConduit = new DrawGuidesConduit(guides);
         drawGuidesConduit.Enabled = true;

         while(true)
         {
            // Any result other than Success, such as Enter or Escape, ends the loop and becomes
            // the command's result.
            rc = getLine.Get(out line);
            if (rc != Result.Success)
            {
               break;
            }

            Guide guide = new Guide();

            guide.line = line;
            guide.activeSpace = doc.ActiveSpace;
            guides.Add(guide);
            // The whole list is serialized again after each addition, so the document string
            // always matches the list.
            guides.ToDoc(doc);

            getLine.FirstPointPrompt = "Guide base point. Press Enter when done.";
         }

         return rc;
      }
   }

   class DrawGuidesConduit : Rhino.Display.DisplayConduit
   {
      CGuides m_guides;

      public DrawGuidesConduit(CGuides guides)
      {
         m_guides = guides;
      }

      protected override void DrawOverlay(Rhino.Display.DrawEventArgs e)
      {
         base.DrawOverlay(e);

         Rhino.Display.RhinoViewport viewport = e.Display.Viewport;
         if (viewport == null)
            return;

         for (int i = 0; i < m_guides.Count(); ++i)
         {
            // Guides whose stored space differs from the current active space are skipped.
            if (m_guides[i].activeSpace != e.RhinoDoc.ActiveSpace)
               continue;

            e.Display.DrawInferenceLine(m_guides[i].line.m_from, m_guides[i].line.m_to, Rhino.ApplicationSettings.SmartTrackSettings.GuideColor, Rhino.Display.DisplayPipeline.InferenceLineType.FadedExtension);
         }
      }
   }

   class Guide
   {
      public Line line;
      public ActiveSpace activeSpace;
   }

   /// <summary>
   /// The guide list is persisted as one space-separated string under _key, and _oldkey is only
   /// consulted by FromDoc as a fallback.
   /// </summary>
   class CGuides : List<Guide>
   {
      public string _key;
      public string _oldkey;

      public CGuides()
      {
         _key = ".RhinoGuides";
         _oldkey = "RhinoGuides";
      }

      public bool ToDoc(Rhino.RhinoDoc doc)
      {
         if (doc == null)
            return false;

         string s = System.String.Empty;
         for (int i = 0; i < this.Count; i++)
         {
            Guide g = this[i];
            if (g == null)
               continue;
            if (i != 0)
               s += " ";
            // Each guide contributes its from point, its to point and its active space cast to
            // int, in the order FromDoc reads them back; G17 keeps enough digits for the doubles
            // to round-trip.
            s += string.Format("{0} {1} {2}", g.line.From.ToString("G17", null), g.line.To.ToString("G17", null), (int)g.activeSpace);
         }

         doc.Strings.SetString(_key, s);
         return true;
      }

      /// <summary>
      /// Returns the number of characters the parser consumed, and FromDoc treats 0 as "no point
      /// here"; result starts as Unset.
      /// </summary>
      static int ParsePoint(string input, out Point3d result)
      {
         result = Point3d.Unset;
         return UnsafeNativeMethods.RHC_RhinoParsePoint2(input, ref result);
      }

      public bool FromDoc(Rhino.RhinoDoc doc)
      {
         if (doc == null)
            return false;

         string str = doc.Strings.GetValue(_key);
         // When only the old key exists, its value is moved under the new key and the old entry is
         // deleted before parsing.
         if (str == null)
         {
            str = doc.Strings.GetValue(_oldkey);
            if (doc.Strings.GetValue(_oldkey) == null)
               return false;

            doc.Strings.Delete(_oldkey);
            doc.Strings.SetString(_key, str);
         }

         // Clearing first means the parsed guides replace the list's contents instead of being
         // appended to it.
         Clear();

         int index = 0;
         // Each pass reads a from point, a to point and a number, advancing index by the
         // characters each parse consumed. The first parse that consumes nothing stops the loop,
         // so a trailing partial entry is dropped while complete earlier entries are kept.
         for (; ; )
         {
            int rc = ParsePoint(str.Substring(index), out Point3d from);
            if (rc == 0)
               break;
            index += rc;

            rc = ParsePoint(str.Substring(index), out Point3d to);
            if (rc == 0)
               break;
            Line line = new Line(from, to);
            index += rc;

            double asl;
            Rhino.Input.StringParserSettings settingsOut = new Rhino.Input.StringParserSettings();
            rc = Rhino.Input.StringParser.ParseNumber(str.Substring(index), str.Length - index, Rhino.Input.StringParserSettings.DefaultParseSettings, ref settingsOut, out asl);
            if (rc == 0)
               break;
            index += rc;

            Guide guide = new Guide();
            guide.line = line;
            // The space was written as an int, so the parsed double is truncated back to int
            // before the enum cast.
            guide.activeSpace =(ActiveSpace)(int) asl;
            Add(guide);
         }

         return false;
      }
   }
}
