/*
 * Asks for a template curve and then a source curve, offering three toggles while the source is
 * being picked. It calls RebuildToMatchTemplateCurve with the chosen values. The result is added
 * on the current layer as a new object, leaving the source in place. The command prints the
 * largest deviation from the source when the rebuild reports one.
 */
using System;

using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
   /// <summary>
   /// Dev test for Curve.RebuildToMatchTemplateCurve. Picks a template curve and a
   /// source curve, then adds a new curve to the document showing the source rebuilt
   /// onto the template.
   /// </summary>
   [CommandStyle(Style.Hidden)]
   public class TestRebuildToMatchTemplate : Command
   {
      public override string EnglishName
      {
         get { return "TestRebuildToMatchTemplate"; }
      }

      /// <summary>Pick a single curve; null when nothing usable was picked.</summary>
      private static Curve PickCurve(string prompt)
      {
         GetObject go = new GetObject();
         go.SetCommandPrompt(prompt);
         go.GeometryFilter = ObjectType.Curve;
         go.DisablePreSelect();
         var rc = go.Get();
         // Any result other than a single picked object gives null, which RunCommand turns into
         // Cancel.
         if (rc != GetResult.Object || 1 != go.ObjectCount)
            return null;
         return go.Object(0).Curve();
      }

      protected override Result RunCommand(RhinoDoc doc, RunMode mode)
      {
         Curve template = PickCurve("Select template curve (donates degree, knots and CV count)");
         if (null == template)
            return Result.Cancel;

         bool bFlipNormal = false;
         // Each toggle is passed by ref to AddOptionToggle on every pass, so a change the user
         // makes survives the next GetObject. The bool locals only seed the starting values.
         OptionToggle optFlip = new OptionToggle(bFlipNormal, "No", "Yes");

         bool preserveTangents = false;
         OptionToggle optTangents = new OptionToggle(preserveTangents, "No", "Yes");

         bool subdFriendly = false;
         OptionToggle optSubD = new OptionToggle(subdFriendly, "No", "Yes");

         Curve source = null;
         while (true)
         {
            // A new GetObject is built on each pass, so the options are added again every time.
            GetObject go = new GetObject();
            go.SetCommandPrompt("Select source curve to rebuild onto the template");
            go.GeometryFilter = ObjectType.Curve;
            go.DisablePreSelect();
            go.AddOptionToggle("FlipSourceDirection", ref optFlip);
            go.AddOptionToggle("PreserveEndTangents", ref optTangents);
            go.AddOptionToggle("SubDFriendly", ref optSubD);

            GetResult rc = go.Get();
            if (rc != GetResult.Option)
            {
               // Any non-option result that is not exactly one object ends the command with
               // whatever result the getter reports, such as Cancel.
               if (rc != GetResult.Object || 1 != go.ObjectCount)
                  return go.CommandResult();
               source = go.Object(0).Curve();
               if (null != source)
                  break;
            }
            // GetResult.Option: loop and GetObject again to pick up the toggle change
         }

         // Starts as a default, zero-length Line, which is not valid. It stays invalid unless the
         // rebuild fills it in, and that decides which message is printed below.
         Line maxDeviation = new Line();
         Curve rebuilt = source.RebuildToMatchTemplateCurve(
            template, optFlip.CurrentValue, optTangents.CurrentValue, optSubD.CurrentValue, ref maxDeviation);
         if (null == rebuilt)
         {
            RhinoApp.WriteLine("RebuildToMatchTemplateCurve failed (unusable template or rebuild failure).");
            return Result.Failure;
         }

         ObjectAttributes attr = new ObjectAttributes
         {
            LayerIndex = doc.Layers.CurrentLayerIndex
         };
         // Guid.Empty signals that the curve could not be added to the document.
         Guid newId = doc.Objects.AddCurve(rebuilt, attr);
         if (Guid.Empty == newId)
            return Result.Failure;

         if (maxDeviation.IsValid)
            RhinoApp.WriteLine("Rebuilt curve added to the current layer. Max deviation from source = {0}.", maxDeviation.Length);
         else
            RhinoApp.WriteLine("Rebuilt curve added to the current layer.");
         doc.Views.Redraw();

         return Result.Success;
      }
   }
}
