/*
 * Runs a hidden command that draws a catenary curve from interactive picks and adds it to the
 * document. RunCommand loads the last-used mode, output style, point count, parameter, length and
 * apex flag from command settings and passes them by reference into GetCatenary. GetCatenary asks
 * in turn for a start point, an end point, an optional gravity direction and a mode-specific
 * fourth input, hands these to a GetCatenaryPoint getter and builds the curve with one of its
 * Catenary* methods. Option changes made at any prompt are written back through the ref
 * parameters, so RunCommand saves them even when the command is cancelled.
 */
using System;

using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.Runtime;
using System.Drawing;
using System.Linq;
using System.Runtime.Remoting.Messaging;
using System.Linq.Expressions;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Hidden style keeps the command out of the normal command list; it still runs by its English
  /// name.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class CatenaryCommand : Command
  {
    public override string EnglishName => "TestMCatenary"; 

    /// <summary>
    /// Drives four prompts on one shared getter and returns Success only when a curve was built; on
    /// any earlier non-point result it returns the getter's own CommandResult, leaving curve_out
    /// unchanged.
    /// </summary>
    Result GetCatenary(ref int mode, ref bool bSmooth, ref int pointcount, ref double dParameter, ref double dLength, ref bool bMarkApex, ref Curve curve_out, ref Point3d apex_out)
    {
      string mytitle = Localization.LocalizeCommandOptionName("Mode", 197);
      // The order of this list sets the mode index used everywhere below: 0 ThroughPoint, 1
      // Length, 2 Parameter, 3 Apex.
      string[] mylist = new string[]
      {        
         Localization.LocalizeCommandOptionValue("ThroughPoint", 201),
         Localization.LocalizeCommandOptionValue("Length", 202),
         Localization.LocalizeCommandOptionValue("Parameter", 532),
         Localization.LocalizeCommandOptionValue("Apex", 542),
      };

      string toggle_output = Localization.LocalizeCommandOptionName("Output", 198);
      OptionToggle smooth = new OptionToggle(bSmooth, Localization.LocalizeCommandOptionValue("Polyline", 543), Localization.LocalizeCommandOptionValue("Smooth", 544));

      string toggle_pointcount = Localization.LocalizeCommandOptionName("Count", 199);
      OptionInteger opt_pointcount = new OptionInteger(pointcount);

      string toggle_markapex = Localization.LocalizeCommandOptionName("MarkApex", 200);
      OptionToggle markapex = new OptionToggle(bMarkApex, Localization.LocalizeCommandOptionValue("No", 545), Localization.LocalizeCommandOptionValue("Yes", 546));

      Localization.LocalizeString("Point count", 187);

      //Points
      GetCatenaryPoint gp = new GetCatenaryPoint();

      //Start
      gp.SetCommandPrompt(Localization.LocalizeString("Start of catenary", 188));
      // Typing a number at the start prompt sets the point count instead of picking a point.
      gp.AcceptNumber(true, false);
      int option_startmode = -1, option_output = -1, option_points = -1, option_markapex = -1;

      while (true)
      {
        // Options are cleared and added again on each pass so the list option shows the current
        // mode after a change.
        gp.ClearCommandOptions();
        gp.UpdateSettings(mode, bSmooth, pointcount);
        option_startmode = gp.AddOptionList(mytitle, mylist, mode);
        option_output = gp.AddOptionToggle(toggle_output, ref smooth);
        option_points = gp.AddOptionInteger(toggle_pointcount, ref opt_pointcount);
        option_markapex = gp.AddOptionToggle(toggle_markapex, ref markapex);
        gp.Get();
        if (gp.Result() == GetResult.Option)
        {
          if (option_startmode == gp.Option().Index)
          {
            mode = gp.Option().CurrentListOptionIndex;
            continue;
          }

          if (option_output == gp.Option().Index)
          {
            bSmooth = smooth.CurrentValue;
            continue;
          }

          if (option_points == gp.Option().Index)
          {
            pointcount = opt_pointcount.CurrentValue;
            continue;
          }

          if (option_markapex == gp.Option().Index)
          {
            bMarkApex = markapex.CurrentValue;
            continue;
          }
          continue;
        }
        else if (gp.Result() == GetResult.Number)
        {
          // A typed count from 3 to 100000 is stored and the prompt repeats; any other number
          // breaks out, and because the result is then not a point the command ends at the check
          // below.
          if (gp.Number() >= 3.0 && gp.Number() <= 100000.0)
          {
            pointcount = (int)Math.Abs(gp.Number());
            continue;
          }
        }
        break;
      }

      if (gp.Result() != GetResult.Point)
        return gp.CommandResult();

      Point3d start = gp.Point();
      // The Catenary* calls at the end are given only the last input, so start, end and gravity
      // reach the getter through these property assignments.
      gp.Point0 = start;
      gp.AcceptNumber(false, false);
      gp.DrawLineFromPoint(start, true);
      
      //End
      gp.SetCommandPrompt(Localization.LocalizeString("End of catenary", 189));
      
      // This loop does not clear or re-add options, so the options registered by the start loop
      // stay active and the stored option indices still match.
      while (true)
      {
        gp.UpdateSettings(mode, bSmooth, pointcount);
        gp.Get();

        if (gp.Result() == GetResult.Option)
        {
          if (option_startmode == gp.Option().Index)
          {
            mode = gp.Option().CurrentListOptionIndex;
            continue;
          }

          if (option_output == gp.Option().Index)
          {
            bSmooth = smooth.CurrentValue;
            continue;
          }

          if (option_points == gp.Option().Index)
          {
            pointcount = opt_pointcount.CurrentValue;
            continue;
          }

          if (option_markapex == gp.Option().Index)
          {
            bMarkApex = markapex.CurrentValue;
            continue;
          }
          continue;
        }
        break;
      }

      if (gp.Result() != GetResult.Point)
        return gp.CommandResult();

      Point3d end = gp.Point();
      gp.Point1 = end;
      // Numbers are accepted again so a point count can be typed at the axis prompt.
      gp.AcceptNumber(true, false);
      gp.DrawLineFromPoint(start, true);
      
      //Axis of catenary
      gp.SetCommandPrompt(Localization.LocalizeString("Catenary axis direction. Press Enter for default", 190));
      // Enter is allowed here so the default gravity direction can be used.
      gp.AcceptNothing(true);
      while(true)
      {
        gp.UpdateSettings(mode, bSmooth, pointcount);
        gp.ClearCommandOptions();
        option_startmode = gp.AddOptionList(mytitle, mylist, mode);
        option_output = gp.AddOptionToggle(toggle_output, ref smooth);
        option_points = gp.AddOptionInteger(toggle_pointcount, ref opt_pointcount);
        option_markapex = gp.AddOptionToggle(toggle_markapex, ref markapex);
        gp.Get();
        if (gp.Result() == GetResult.Option)
        {
          if (option_startmode == gp.Option().Index)
          {
            mode = gp.Option().CurrentListOptionIndex;
            continue;
          }

          if (option_output == gp.Option().Index)
          {
            bSmooth = smooth.CurrentValue;
            continue;
          }

          if (option_points == gp.Option().Index)
          {
            pointcount = opt_pointcount.CurrentValue;
            continue;
          }

          if (option_markapex == gp.Option().Index)
          {
            bMarkApex = markapex.CurrentValue;
            continue;
          }
          continue;
        }
        else if (gp.Result() == GetResult.Number)
        {
          if (gp.Number() >= 3.0 && gp.Number() <= 100000.0)
          {
            pointcount = (int)Math.Abs(gp.Number());
            continue;
          }
        }
        break;
      }

      if (gp.Result() != GetResult.Point)
      {
        // A non-point result goes on only when it is Enter and a view exists, because the default
        // direction is read from that view's construction plane.
        if (gp.Result() != GetResult.Nothing || gp.View() == null)
        {
          return gp.CommandResult();
        }
      }

      // A picked point gives gravity as the vector from start to that point; Enter uses the
      // negative Y axis of the active construction plane.
      Vector3d gravity = gp.Result() != GetResult.Nothing ? gp.Point() - start : -gp.View().ActiveViewport.ConstructionPlane().YAxis;
      gp.Gravity = gravity;
      // The opposite of gravity serves as the catenary's up direction.
      Vector3d zero = -gravity;

      //Point on catenary
      Vector3d vector;
      // Two cross products remove the up component from end minus start. With up (0,1,0) and end
      // minus start (10,5,0), normal is (0,0,10) and the second product gives (10,0,0), the
      // horizontal direction toward the end.
      vector = end - start; 
      Vector3d normal = Vector3d.CrossProduct(vector, zero);
      vector = Vector3d.CrossProduct(zero, normal);

      // The plane has its X axis horizontal toward the end and its Y axis pointing up, so plane
      // coordinates of the end give its horizontal offset and its height relative to start.
      Plane plane = new Plane(start, vector, zero);
      Point2d cp = Point2d.Origin;

      // If ClosestParameter fails, cp stays at the origin.
      if(plane.ClosestParameter(end, out double x, out double y))
      {
        cp.X = x;
        cp.Y = y;
      }
      
      // The point at twice the end's horizontal offset and at the start's height. With end at
      // plane coordinates (10,-5) it is (20,0), mirroring start across the vertical through end,
      // so a curve through all three is the symmetric case.
      Point3d point_1 = plane.PointAt(2 * cp.X, 0);

      while (true)
      {
        gp.UpdateSettings(mode, bSmooth, pointcount);
        // reset so input changes correctly
        gp.ClearDefault();
        gp.ClearConstraints();
        gp.ClearConstructionPoints();
        gp.AcceptNothing(false);
        gp.AcceptNumber(false, false);
        gp.EnableDrawLineFromPoint(false);

        gp.SetBasePoint(Point3d.Unset, false);
        if(mode == 0) // ThroughPoint
        {
          // The mirrored point is offered only when the end lies below the start, where Enter
          // makes the end the lowest point of the curve.
          if(cp.Y < 0)
          {
            gp.AddConstructionPoint(point_1);

            gp.SetCommandPrompt(Localization.LocalizeString("Point on catenary. Press Enter to end at apex", 191));
            gp.AcceptNothing(true);
          }
          else
          {
            gp.SetCommandPrompt(Localization.LocalizeString("Point on catenary", 192));
          }
        }
        else if(mode == 1) // Length
        {
          gp.DrawLineFromPoint(start, true);

          gp.SetCommandPrompt(Localization.LocalizeString("Catenary length", 193));
          gp.AcceptNumber(true, false);
          // The stored length starts as RhinoMath.UnsetValue, which is negative, so no default is
          // offered until a length has been computed once.
          if(dLength > 0)
          {
            gp.SetDefaultNumber(dLength);
            gp.AcceptNothing(true); 
          }
        }
        else if(mode == 2) // Parameter
        {
          gp.DrawLineFromPoint(start, false);

          gp.SetCommandPrompt(Localization.LocalizeString("Catenary parameter", 194));
          gp.AcceptNumber(true, false);
          if(dParameter > 0)
          {
            gp.SetDefaultNumber(dParameter);
            gp.AcceptNothing(true);
          }
        }
        else if(mode == 3) // Apex
        {
          gp.SetCommandPrompt(Localization.LocalizeString("Catenary apex", 195));
        }

        gp.Get();
        // An option result loops back to prompt again with the new settings; any other result
        // leaves the loop.
        if (gp.Result() == GetResult.Option)
        {
          if (option_startmode == gp.Option().Index)
          {
            mode = gp.Option().CurrentListOptionIndex;
            continue;
          }

          if (option_output == gp.Option().Index)
          {
            bSmooth = smooth.CurrentValue;
            continue;
          }

          if (option_points == gp.Option().Index)
          {
            pointcount = opt_pointcount.CurrentValue;
            continue;
          }

          if (option_markapex == gp.Option().Index)
          {
            bMarkApex = markapex.CurrentValue;
            continue;
          }
        } 
        else
        {
          break;
        }
      }

      // Point, Enter and number are the only results that can reach curve construction; anything
      // else, such as cancel, ends here.
      if (gp.Result() != GetResult.Point && 
        gp.Result() != GetResult.Nothing && 
        gp.Result() != GetResult.Number)
        return gp.CommandResult();

      Curve cat = null;
      double tolerance = 0;
      if(mode == 0) // ThroughPoint
      {
        // End tangent to catenary is horizontal
        double length=0, parameter=0;
        // The second argument is tried as false first and as true only when that call returns no
        // curve.
        cat = gp.CatenaryFromPoints(gp.Result() != GetResult.Nothing ? gp.Point() : point_1, 
          false, out length, out parameter, out apex_out, out tolerance);
        if (cat == null)
        {
          cat = gp.CatenaryFromPoints(gp.Result() != GetResult.Nothing ? gp.Point() : point_1, 
            true, out length, out parameter, out apex_out, out tolerance);
        }

        if(cat != null)
        {
          dLength = length;
          dParameter = parameter;
        }
      }
      else if(mode == 1) // Length
      {
        // Direction of length
        bool reverse = false;
        // Length of curve
        double parameter = 0.0;

        // A typed number is used as is, Enter reuses the stored length, and a picked point gives
        // its distance from start.
        double length = gp.Result() == GetResult.Number ? gp.Number() : 
          (gp.Result() == GetResult.Nothing ? dLength : gp.Point().DistanceTo(start));
        if (gp.Result() == GetResult.Point)
        {
          // For a picked point, reverse is set when the point lies on the up side of start; with
          // gravity (0,-1,0) and a point 4 units above start the dot product is -4, so reverse is
          // true.
          reverse = gravity * (gp.Point() - start) < 0;
        }
        else if(length < 0)
        {
          // A typed or stored negative value flips to positive and sets reverse, so the sign of
          // the number selects the direction.
          length = -length;
          reverse = true;
        }

        cat = gp.CatenaryFromLength(length, reverse, out parameter, out apex_out, out tolerance);
        if (cat != null)
        {
          dLength = length;
          dParameter = parameter;
        }
      }
      else if(mode == 2) // Parameter
      {
        // Direction of length
        bool reverse = false;
        // Length of curve
        double length = 0.0;
        // Same input handling as the length mode, but the value is the catenary parameter and the
        // method returns the length.
        double parameter = gp.Result() == GetResult.Number ? gp.Number() : 
          (gp.Result() == GetResult.Nothing ? dParameter : gp.Point().DistanceTo(start));
        
        if(gp.Result() == GetResult.Point)
        {
          reverse = gravity * (gp.Point() - start) < 0;
        }
        else if (parameter < 0)
        {
          parameter = -parameter;
          reverse = true;
        }
        
        cat = gp.CatenaryFromParameter(parameter, reverse, out length, out apex_out, out tolerance);
        if(cat != null)
        {
          dParameter = parameter;
          dLength = length;
        }
      }
      else if(mode == 3) // Apex
      {
        double parameter = 0;
        double length = 0;
        // The reset above turns off number and Enter input for this mode, so the result here is
        // always a picked point.
        cat = gp.CatenaryFromApex(gp.Point(), false, out parameter, out length, out apex_out, out tolerance);
        if(cat == null)
        {
          cat = gp.CatenaryFromApex(gp.Point(), true, out parameter, out length, out apex_out, out tolerance);
        }

        if (cat != null)
        {
          dLength = parameter;
          dParameter = length;
        }
      }

      // When no mode produced a curve the command fails and the stored length and parameter keep
      // their previous values.
      if (cat == null)
        return Result.Failure;
      curve_out = cat;

      //Approximate the achieved tolerance
      if (tolerance > 0)
        RhinoApp.WriteLine(Localization.LocalizeString("Approximate achieved tolerance = {0}\n",196), tolerance);

      return Result.Success;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Result rc;
      // Each setting falls back to a default on first use; parameter and length default to
      // RhinoMath.UnsetValue, which GetCatenary treats as having no stored value.
      int m_catenary_mode = Settings.GetInteger("CatenaryMode", 0);
      bool m_bSmooth = Settings.GetBool("Smooth", true);
      int m_pointcount = Settings.GetInteger("PointCount", 20);
      double m_parameter = Settings.GetDouble("Parameter", RhinoMath.UnsetValue);
      double m_length = Settings.GetDouble("Length", RhinoMath.UnsetValue);
      bool m_bAddApex = Settings.GetBool("MarkApex", false);

      Point3d apex = Point3d.Unset;
      Curve rc_curve = null;
      rc = GetCatenary(ref m_catenary_mode, ref m_bSmooth, ref m_pointcount, ref m_parameter,
        ref m_length, ref m_bAddApex, ref rc_curve, ref apex);

      // Settings are saved whatever the result, so option changes made before a cancel are kept
      // for the next run.
      Settings.SetInteger("CatenaryMode", m_catenary_mode);
      Settings.SetBool("Smooth", m_bSmooth);
      Settings.SetInteger("PointCount", m_pointcount);
      Settings.SetDouble("Parameter", m_parameter);
      Settings.SetDouble("Length", m_length);
      Settings.SetBool("MarkApex", m_bAddApex);
      
      if(rc == Result.Success)
      {
        // The curve is added only when it exists and is valid.
        if (!(rc_curve == null || !rc_curve.IsValid))
          doc.Objects.AddCurve(rc_curve);
        // apex starts as Point3d.Unset, so a point is added only when MarkApex is on and a
        // Catenary* call set a valid apex.
        if (m_bAddApex && apex.IsValid)
          doc.Objects.AddPoint(apex);
      }

      doc.Views.Redraw();

      return rc;
    }
  }
}
