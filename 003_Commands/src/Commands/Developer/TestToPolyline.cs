/*
 * Asks for one curve and then offers the DeleteInput toggle until the user presses Enter. It
 * converts the curve to a polyline with fixed angle and distance tolerances. When deleting, it
 * copies the input's attributes and active visual analysis modes and then deletes the input. The
 * polyline is added with those attributes, and grips and analysis modes are restored on the new
 * object.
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
   [CommandStyle(Style.Hidden)]
   public class TestToPolyline : Command
   {
      public override string EnglishName
      {
         get { return "TestToPolyline"; }
      }
      protected override Result RunCommand(RhinoDoc doc, RunMode mode)
      {
         bool delete_input = true;
         OptionToggle delete_input_toggle = new OptionToggle(delete_input, "No", "Yes");

         Curve input_curve = null;
         ObjRef inputCurveObjRef = null;

         // Each pass uses a GetObject while no curve has been picked and a GetOption afterwards.
         // Both are handled through GetBaseClass for the calls they share.
         while (true)
         {
            GetBaseClass go;
            int iodelete = -1;

            if( null != input_curve )
            {
               GetOption go1 = new GetOption();
               go = go1;
            }
            else
            {
               GetObject go1 = new GetObject();
               go = go1;
            }

            // use go for shared methods 
            go.AcceptNothing(null != input_curve);
            // The index returned here is kept so that an option result can be matched to this
            // toggle.
            iodelete = go.AddOptionToggle("DeleteInput", ref delete_input_toggle);
            
            go.SetCommandPrompt(null == input_curve ? "Select Curve:" : "Press Enter when done:");

            GetResult go_result;
            if (null == input_curve)
            {
               GetObject getcurve = (GetObject)go;
               getcurve.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
               go_result = getcurve.Get();
            }
            else
            {
               GetOption getopt = (GetOption)go;
               go_result = getopt.Get();
            }

            if (go_result == GetResult.Option)
            {
               // An option pick only refreshes delete_input and repeats the prompt; a curve
               // already picked is kept.
               if (go.Option().Index == iodelete)
                  delete_input = delete_input_toggle.CurrentValue;
               continue;
            }
            else if (go_result == GetResult.Cancel)
            {
               return Result.Nothing;
            }
            // With AcceptNothing(true), the getter will return .Nothing when
            // the user right-clicks or presses Enter.
            if (go_result == GetResult.Nothing)
            {
               // Done picking
               break;
            }

            if (null == input_curve)
            {
               GetObject getcurve = (GetObject)go;  // define getcurve since only it has object count
               if (go_result != GetResult.Object || 1 != getcurve.ObjectCount)
                  return Result.Cancel;

               inputCurveObjRef = getcurve.Object(0);
               if (null != inputCurveObjRef)
                  input_curve = inputCurveObjRef.Curve();

               // Once a curve is held, the loop goes on to the Enter/option phase; a null curve
               // falls through and the pick is asked for again.
               if (null != input_curve)
                  continue;
            }
         }

         if (null == input_curve)
         {
            RhinoApp.WriteLine("Error getting curve.");
            return Result.Nothing;
         }

         // The grips state is read before the input may be deleted below, since it comes from that
         // object.
         bool grips_on = inputCurveObjRef.Object().GripsOn;
         double tolerance = doc != null ? doc.ModelAbsoluteTolerance : 0.0001;
         // The angle tolerance of 3 degrees becomes 3 * π / 180 ≈ 0.0524 radians before being
         // passed.
         PolylineCurve polyline = input_curve.ToPolyline(0.001, 3.0 * Math.PI / 180.0, 0.0, -1.0);

         ObjectAttributes attributes = null;
         Rhino.Display.VisualAnalysisMode[] vams = null;
         // Attributes and analysis modes are copied only when the input is deleted, with the
         // colour source reset to the layer; otherwise attributes stays null.
         if (delete_input && inputCurveObjRef != null)
         {
            attributes = inputCurveObjRef.Object().Attributes;
            attributes.ColorSource = ObjectColorSource.ColorFromLayer;

            vams = inputCurveObjRef.Object().GetActiveVisualAnalysisModes();

            // Deletion happens after attributes and analysis modes are read, because both come
            // from the input object.
            doc.Objects.Delete(inputCurveObjRef.Object());
         }

         if (polyline != null)
         {
            var id = doc.Objects.Add(polyline, attributes);
            // The new object is looked up by id so grips and analysis modes can be set on it.
            var rhinoObject = doc.Objects.FindId(id);
            if (rhinoObject != null)
            {
               // Grips are switched on only when the input had them on.
               if (grips_on)
                  rhinoObject.GripsOn = grips_on;

               if (vams != null)
               {
                  for (int i = 0; i < vams.Length; ++i)
                  {
                     rhinoObject.EnableVisualAnalysisMode(vams[i], true);
                  }
               }
            }
         }
         return Result.Success;
      }
   }
}
