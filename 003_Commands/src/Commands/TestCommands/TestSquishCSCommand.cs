/*
 * Implements three Rhino test commands. TestSquishCS flattens a picked surface, single-face Brep
 * or mesh into a 2-D pattern with a Squisher, carries selected curves, points, point clouds and
 * text dots along, and reports how area and constrained line lengths differ between the Squisher's
 * 3-D and 2-D meshes. It can also decorate the result with coloured points and text dots.
 * TestSquishBackCS takes marks drawn on a pattern that Squisher recognizes as squished, passes
 * them to Squisher.SquishBack2dMarks and adds what it returns to the document. TestEnableCloudZoo
 * only requests plug-in settings for the running Rhino id. Squish options are read from the
 * command's persistent Settings as defaults and are written back only when TestSquishCS reaches
 * its end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestSquishCSCommand : Command
  {
    /// <summary>
    /// Static so TestSquishBackCS can name this command in its hint message.
    /// </summary>
    public static string EnglishCommandName { get { return "TestSquishCS"; } }
    public override string EnglishName { get { return EnglishCommandName; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // One Squisher runs the squish and is then queried for its 2-D and 3-D meshes and
      // constrained lines, so the same instance must be used for both steps.
      Squisher squisher = new Squisher();
      SquishParameters parameters = new SquishParameters();

      // Each toggle starts from the value saved by the last completed run; the SplitSeams and
      // Material defaults come from a fresh SquishParameters, so SplitSeams defaults to the
      // inverse of PreserveTopology.
      OptionToggle splitSeams = new OptionToggle(Settings.GetBool("SplitSeams", !parameters.PreserveTopology), "No", "Yes");
      OptionToggle boundary = new OptionToggle(Settings.GetBool("PreserveBoundary", false), "No", "Yes");
      OptionToggle material = new OptionToggle(Settings.GetBool("Material", parameters.Algorithm == SquishFlatteningAlgorithm.MaterialModel), "Floppy", "Rigid");
      OptionToggle outside = new OptionToggle(Settings.GetBool("Outside", false), "Up", "Down");
      OptionToggle decorate = new OptionToggle(Settings.GetBool("Decorate", false), "No", "Yes");
      // Indices 0 to 4 are built-in deformation modes, 5 to 7 select the stored CustomA to CustomC
      // coefficient sets, and 8 is not a mode but opens GetCustomOptionsSetter to edit one of
      // those sets.
      string[] listValues = new string[] { "Free", "StretchMostly", "StretchOnly", "CompressMostly", "CompressOnly", "CustomA", "CustomB", "CustomC", "CustomSetup" };
      // Holds -1 until a prompt registers the Deformation list; it is reassigned on every prompt
      // because each new getter numbers its options afresh.
      int opListIndex = -1;
      int DeformationListIndex = Settings.GetInteger("Deformation", 0);
      // Stays true only while every pick was preselected; in that case the user never saw the
      // options during selection, so the Squishing options prompt runs before squishing.
      bool repeatMany = true;

      ObjRef objRef = null;
      RhinoObject rhinoObject = null;
      Surface surface_source = null;
      Mesh mesh_source = null;

      // Loops until one source is picked: option clicks re-prompt, Cancel ends the command, and a
      // picked object breaks out.
      for (; ; )
      {

        GetObject getObject = new GetObject();
        getObject.GeometryFilter = ObjectType.Surface | ObjectType.Mesh;
        getObject.SetCommandPrompt("Select 3-D shape surface or mesh");

        // Options appear on selection prompts only in interactive mode; scripted runs set them at
        // the Squishing options prompt instead, which always runs in that mode.
        if (mode == Rhino.Commands.RunMode.Interactive)
        {
          getObject.AddOptionToggle("SplitSeams", ref splitSeams);
          getObject.AddOptionToggle("PreserveBoundary", ref boundary);
          opListIndex = getObject.AddOptionList("Deformation", listValues, DeformationListIndex);
          getObject.AddOptionToggle("Material", ref material);
          getObject.AddOptionToggle("Outside", ref outside);
          getObject.AddOptionToggle("Decorate", ref decorate);
        }

        GetResult result = getObject.Get();
        if (result == Rhino.Input.GetResult.Cancel)
          return Result.Cancel;
        else if (result == Rhino.Input.GetResult.Option)
        {
          CommandLineOption lineoption = getObject.Option();
          if (lineoption == null)
            return Result.Failure;
          else if (lineoption.Index == opListIndex)
          {
            // CustomSetup (8) is never stored as the index; GetCustomOptionsSetter sets
            // DeformationListIndex to 5, 6 or 7 only when the user finishes editing a set, e.g.
            // editing B yields 6.
            int index = lineoption.CurrentListOptionIndex;
            if (index < 8)
            {
              DeformationListIndex = lineoption.CurrentListOptionIndex;
              continue;
            }
            else if (index == 8)
            {
              GetCustomOptionsSetter(ref DeformationListIndex);
              continue;
            }
            else
            {
              // An index above 8 falls back to Free and the loop re-prompts.
              DeformationListIndex = 0;
            }
          }
        }
        else if (result == Rhino.Input.GetResult.Object)
        {
          // A pick made at this prompt means the user saw the options, so no extra options prompt
          // follows.
          if (!getObject.ObjectsWerePreselected)
            repeatMany = false;
          objRef = getObject.Object(0);
          rhinoObject = objRef.Object();
          if (rhinoObject == null)
            return Result.Failure;
          
          // The source is tried as a surface, then a mesh, then a Brep whose single face is used;
          // a Brep with more than one face ends the command with Failure.
          surface_source = objRef.Surface();

          if (surface_source == null)
          {
            mesh_source = objRef.Mesh();
            if (mesh_source == null)
            {
              Brep b = objRef.Brep();
              if (b != null && b.Faces.Count == 1)
                surface_source = b.Faces[0];
              else
                return Result.Failure;
            }
          }
          break;
        }
      }

      // marks and sourceAttributes grow in step, so index i of one belongs to index i of the
      // other.
      List<GeometryBase> marks = new List<GeometryBase>();
      List<ObjectAttributes> sourceAttributes = new List<ObjectAttributes>();

      for (; ; )
      {
        GetObject getObject = new GetObject();
        getObject.SetCommandPrompt("Select curves or points on 3-D shape");

        if (mode == Rhino.Commands.RunMode.Interactive)
        {
          getObject.AddOptionToggle("SplitSeams", ref splitSeams);
          getObject.AddOptionToggle("PreserveBoundary", ref boundary);
          opListIndex = getObject.AddOptionList("Deformation", listValues, DeformationListIndex);
          getObject.AddOptionToggle("Material", ref material);
          getObject.AddOptionToggle("Outside", ref outside);
          getObject.AddOptionToggle("Decorate", ref decorate);
        }

        // Enter with nothing selected is allowed, so the shape can be squished without marks.
        getObject.AcceptNothing(true);
        getObject.GeometryFilter = (ObjectType.Curve | ObjectType.Point | ObjectType.PointSet | ObjectType.TextDot);
        getObject.GetMultiple(1, 0);
        // Cancel or any other non-success result ends the command without squishing or saving
        // settings.
        if (getObject.CommandResult() != Result.Success)
          return getObject.CommandResult();
        // Nothing clears repeatMany and then reaches the break below with marks empty.
        if (getObject.Result() == GetResult.Nothing)
          repeatMany = false;

        if (getObject.Result() == GetResult.Option)
        {
          CommandLineOption lineoption = getObject.Option();
          if (lineoption != null)
          {
            if (lineoption.Index == opListIndex)
            {
              int index = lineoption.CurrentListOptionIndex;
              if (index < 8)
              {
                DeformationListIndex = lineoption.CurrentListOptionIndex;
                continue;
              }
              else if (index == 8)
              {
                GetCustomOptionsSetter(ref DeformationListIndex);
                continue;
              }
              else
              {
                DeformationListIndex = 0;
              }
            }
          }
          // Every option, toggles included, re-prompts for marks.
          continue;
        }
        
        if (getObject.Result() == GetResult.Object)
        {
          marks.Capacity = getObject.ObjectCount;
          for (int i = 0; i < getObject.ObjectCount; i++)
          {
            ObjRef objref = getObject.Object(i);
            // Geometry of other kinds is skipped without adding an attributes entry, which keeps
            // both lists aligned.
            if (objref.Curve() == null &&
              objref.Point() == null &&
              objref.PointCloud() == null &&
              objref.TextDot() == null)
            {
              continue;
            }
            GeometryBase geometry = objref.Geometry();
            if (geometry != null)
            {
              ObjectAttributes attr = null;
              marks.Add(geometry);

              RhinoObject obj = objref.Object();
              if (obj != null)
              {
                attr = obj.Attributes;
                // The cleared id lets these attributes be reused for a new object when the
                // adjusted mark is added later.
                if (attr != null)
                  attr.ObjectId = Guid.Empty;
              }

              sourceAttributes.Add(attr);
            }
          }
          if (!getObject.ObjectsWerePreselected)
            repeatMany = false;
        }
        break;
      }

      // Runs when all picks were preselected, and always in scripted mode; Enter or any non-option
      // result leaves with the current options.
      while (repeatMany || mode != Rhino.Commands.RunMode.Interactive)
      {
        GetOption go = new GetOption();
        go.SetCommandPrompt("Squishing options");

        go.AddOptionToggle("SplitSeams", ref splitSeams);
        go.AddOptionToggle("PreserveBoundary", ref boundary);
        opListIndex = go.AddOptionList("Deformation", listValues, DeformationListIndex);
        go.AddOptionToggle("Material", ref material);
        go.AddOptionToggle("Outside", ref outside);
        go.AddOptionToggle("Decorate", ref decorate);
        go.AcceptNothing(true);
        go.Get();
        if (go.CommandResult() != Result.Success)
          return go.CommandResult();


        if (go.Result() == GetResult.Option)
        {
          CommandLineOption lineoption = go.Option();
          if (lineoption != null)
          {
            if (lineoption.Index == opListIndex)
            {
              int index = lineoption.CurrentListOptionIndex;
              if (index < 8)
              {
                DeformationListIndex = lineoption.CurrentListOptionIndex;
                continue;
              }
              else if (index == 8)
              {
                GetCustomOptionsSetter(ref DeformationListIndex);
                continue;
              }
              else
              {
                DeformationListIndex = 0;
              }
            }
          }
        }
        else
        {
          break;
        }
      }

      // Options are applied only here, after all prompts, so a change made at any prompt takes
      // effect.
      parameters.PreserveTopology = !splitSeams.CurrentValue;
      parameters.Algorithm = material.CurrentValue ? SquishFlatteningAlgorithm.MaterialModel : SquishFlatteningAlgorithm.AffineJacobian;

      // Coefficients stay 1.0 for built-in modes and for a custom set that was never saved.
      double sBoundaryStretchC = 1.0, sBoundaryCompressC = 1.0, sInteriorStretchC = 1.0, sInteriorCompressC = 1.0;
      // Custom indices map to child settings by offset: index 7 reads Custom2, the set edited as
      // C.
      if (DeformationListIndex >= 5)
      {
        PersistentSettings presetting = null;
        if (Settings.TryGetChild(string.Format("Custom{0}", DeformationListIndex - 5), out presetting))
        {
          sBoundaryStretchC = presetting.GetDouble("BoundaryStretchC", 1.0);
          sBoundaryCompressC = presetting.GetDouble("BoundaryCompressC", 1.0);
          sInteriorStretchC = presetting.GetDouble("InteriorStretchC", 1.0);
          sInteriorCompressC = presetting.GetDouble("InteriorCompressC", 1.0);
        }
      }

      // The cast caps indices above 5 at 5, so CustomA, CustomB and CustomC all pass deformation
      // value 5 and differ only in the four coefficients; index 6 gives value 5 with the Custom1
      // values.
      parameters.SetDeformation((SquishDeformation)(DeformationListIndex > 5 ? 5 : DeformationListIndex), boundary.CurrentValue,
        sBoundaryStretchC, sBoundaryCompressC, sInteriorStretchC, sInteriorCompressC);
      parameters.SaveMapping = true;

      // Null when there are no marks, so nothing is added back after squishing.
      List<GeometryBase> adjusted_marks = marks != null && marks.Count > 0
        ? new List<GeometryBase>(marks.Count)
        : null;

      Brep brep_result = null;
      Mesh mesh_result = null;

      if (surface_source != null)
      {
        brep_result = squisher.SquishSurface(parameters, surface_source, marks, adjusted_marks);
        if (brep_result != null)
        {
          // With Outside set, the result is flipped after squishing and before it is added.
          if (outside.CurrentValue)
            brep_result.Flip();
          doc.Objects.AddBrep(brep_result);
        }
      }
      else if (mesh_source != null)
      {
        
        mesh_result = squisher.SquishMesh(parameters, mesh_source, marks, adjusted_marks);
        // All four flags are set so the mesh's orientation-related data is reversed together.
        if (mesh_result != null && outside.CurrentValue)
          mesh_result.Flip(true, true, true, true);
        if(mesh_result != null)
          doc.Objects.AddMesh(mesh_result);
      }

      // Each adjusted mark is added with the attributes of the mark at the same index, or document
      // defaults when none were captured; null entries are skipped.
      if (adjusted_marks != null)
      {
        for (int i = 0; i < adjusted_marks.Count; i++)
        {
          GeometryBase g = adjusted_marks[i];
          if (g != null)
          {
            ObjectAttributes attr = sourceAttributes[i];
            if (attr == null)
              attr = doc.CreateDefaultAttributes();
            doc.Objects.Add(g, attr);
          }
        }
      }


      // These are read from the same Squisher after squishing; the area report below runs only
      // when both meshes exist.
      Mesh mesh2 = squisher.Get2dMesh();
      Mesh mesh3 = squisher.Get3dMesh();

      Line[] constrainedLines2d = squisher.GetLengthConstrained2dLines();
      Line[] constrainedLines3d = squisher.GetLengthConstrained3dLines();

      if (mesh2 != null && mesh3 != null)
      {
        double area2d = 0.0, area3d = 0.0;
        AreaMassProperties amp2 = AreaMassProperties.Compute(mesh2, true, false, false, false);
        AreaMassProperties amp3 = AreaMassProperties.Compute(mesh3, true, false, false, false);
        if (amp2 != null)
          area2d = amp2.Area;
        if (amp3 != null)
          area3d = amp3.Area;
        if (area3d > 0.0 && area2d > 0.0)
        {
          Rhino.RhinoApp.Write("Area: ");
          // Percent of the 3-D area, e.g. 3-D 10.0 and 2-D 9.9 give 1.0 and print expands 1.000;
          // values within 0.001 either way print unchanged.
          double percentage = 100 * (area3d - area2d) / area3d;
          if (percentage >= 0.001)
            Rhino.RhinoApp.WriteLine("expands {0:F3} (3d area is larger)", percentage);
          else if (percentage <= -0.001)
            Rhino.RhinoApp.WriteLine("contracts {0:F3} (3d area is smaller)", -percentage);
          else
            Rhino.RhinoApp.WriteLine("unchanged");
        }
      }

      bool decorateResult = decorate.CurrentValue;

      // Line statistics pair the 2-D and 3-D arrays index by index, so unequal lengths skip both
      // the report and the decoration.
      if (constrainedLines2d != null &&
        constrainedLines3d != null &&
        constrainedLines2d.Length == constrainedLines3d.Length)
      {
        int compressedCount = 0, expandedCount = 0;
        double compressionSum = 0.0, expansionSum = 0.0, maxExpansion = 0.0, maxCompression = 0.0;
        // Default entries have e of 0, so the first ten qualifying lines fill the array; it is
        // kept sorted ascending so slot 0 always holds the smallest kept error.
        ErrPt[] worstErrors = new ErrPt[10];
        Rhino.Geometry.PointCloud compressed2d = new Rhino.Geometry.PointCloud();
        Rhino.Geometry.PointCloud expanded2d = new Rhino.Geometry.PointCloud();
        Rhino.Geometry.PointCloud compressed3d = new Rhino.Geometry.PointCloud();
        Rhino.Geometry.PointCloud expanded3d = new Rhino.Geometry.PointCloud();

        // Compressed items are red and expanded items green; the duplicate is taken before
        // colouring so the two attribute sets are set independently.
        Rhino.DocObjects.ObjectAttributes compressedAttributes = doc.CreateDefaultAttributes();
        Rhino.DocObjects.ObjectAttributes expandedAttributes = compressedAttributes.Duplicate();
        compressedAttributes.ObjectColor = System.Drawing.Color.FromArgb(255, 255, 0, 0);
        compressedAttributes.ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromObject;
        expandedAttributes.ObjectColor = System.Drawing.Color.FromArgb(255, 0, 255, 0);
        expandedAttributes.ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromObject;

        int lineCount = constrainedLines2d.Length;
        double cpctMult;
        double epctMult;
        for (int lineIndex = 0; lineIndex < lineCount; ++lineIndex)
        {
          Line line2d = constrainedLines2d[lineIndex];
          Line line3d = constrainedLines3d[lineIndex];
          double length2d = line2d.Length;
          double length3d = line3d.Length;
          // Signed percent change relative to the 3-D length: 3-D 10 with 2-D 10.5 gives -5 and
          // counts as compression, while 3-D 10 with 2-D 9.8 gives +2 and counts as expansion.
          // Changes smaller than 0.01 in size are left out of the statistics.
          double change = 100 * (length3d - length2d) / length3d;
          if (Math.Abs(change) >= 0.01)
          {
            if (change < 0.0)
            {
              compressedCount++;
              compressionSum += change;
              if (change < maxCompression)
                maxCompression = change;
            }
            else
            {
              expandedCount++;
              expansionSum += change;
              if (change > maxExpansion)
                maxExpansion = change;
            }
          }

          // Decoration uses a coarser 0.1 threshold and marks each such line by its midpoints in
          // both the 2-D and 3-D results.
          if (decorateResult && Math.Abs(change) >= 0.1)
          {
            if (change < 0.0)
            {
              compressed2d.Add(line2d.PointAt(0.5));
              compressed3d.Add(line3d.PointAt(0.5));
            }
            else
            {
              expanded2d.Add(line2d.PointAt(0.5));
              expanded3d.Add(line3d.PointAt(0.5));
            }
            // Replaces the smallest kept error when this one is at least as large, then re-sorts,
            // so after the loop the array holds the ten largest errors seen.
            if (Math.Abs(change) >= worstErrors[0].e)
            {
              worstErrors[0].d = change;
              worstErrors[0].e = Math.Abs(change);
              worstErrors[0].P2 = line2d.PointAt(0.5);
              worstErrors[0].P3 = line3d.PointAt(0.5);
              System.Array.Sort(worstErrors);
            }
          }
        }

        // Converts counts to percent of all constrained lines, e.g. 200 lines with 150 compressed
        // and 50 expanded give 75 and 25.
        cpctMult = lineCount > 0 ? 100.0 / lineCount : 0.0;
        epctMult = cpctMult;
        cpctMult *= compressedCount;
        epctMult *= expandedCount;
        // In that example the sum is 100, so both are scaled by 0.999 to 74.925 and 24.975.
        if (cpctMult + epctMult >= 100)
        {
          double scale = 99.9 / (cpctMult + epctMult); // Subtle: don't let the combined spread equal the entire model
          cpctMult *= scale;
          epctMult *= scale;
        }

        // Shares under 1 print with one decimal so small percentages don't round to 0.
        if (compressedCount > 0)
          Rhino.RhinoApp.WriteLine(cpctMult >= 1.0 ? "Compression: average={0:F2}, maximum={1:F2} (in {2:F0} of pattern)" : "Compression: average={0:F2}, maximum={1:F2} (in {2:F1} of pattern)", Math.Abs(compressionSum / compressedCount), Math.Abs(maxCompression), cpctMult);
        else
          Rhino.RhinoApp.WriteLine("none");
        if (expandedCount > 0)
          Rhino.RhinoApp.WriteLine("Expansion: " + (epctMult >= 1.0 ? "average={0:F2}, maximum={1:F2} (in {2:F0} of pattern)" : "average={0:F2}, maximum={1:F2} (in {2:F1} of pattern)"), Math.Abs(expansionSum / expandedCount), Math.Abs(maxExpansion), epctMult);
        else
          Rhino.RhinoApp.WriteLine("none");

        // Point clouds are added only when non-empty; the 2-D items and the 3-D items each go into
        // their own group.
        if (decorateResult)
        {
          List<System.Guid> group2d = new List<System.Guid>(2);
          List<System.Guid> group3d = new List<System.Guid>(2);
          if (compressed2d.Count > 0)
          {
            Guid id = doc.Objects.AddPointCloud(compressed2d, compressedAttributes);
            group2d.Add(id);
          }
          if (expanded2d.Count > 0)
          {
            Guid id = doc.Objects.AddPointCloud(expanded2d, expandedAttributes);
            group2d.Add(id);
          }
          if (compressed3d.Count > 0)
          {
            Guid id = doc.Objects.AddPointCloud(compressed3d, compressedAttributes);
            group3d.Add(id);
          }
          if (expanded3d.Count > 0)
          {
            Guid id = doc.Objects.AddPointCloud(expanded3d, expandedAttributes);
            group3d.Add(id);
          }

          // Only slots holding an error above 0.1 get text dots, which show the signed change to
          // one decimal at the 2-D and 3-D midpoints.
          for (int idx = 0; idx < worstErrors.Length; ++idx)
          {
            if (worstErrors[idx].e > 0.1)
            {
              Rhino.DocObjects.ObjectAttributes atts = worstErrors[idx].d < 0.0 ? compressedAttributes : expandedAttributes;
              string actual = string.Format("{0:F1}", worstErrors[idx].d);
              Rhino.Geometry.TextDot dot1 = new Rhino.Geometry.TextDot(actual, worstErrors[idx].P2);
              Rhino.Geometry.TextDot dot2 = new Rhino.Geometry.TextDot(actual, worstErrors[idx].P3);
              Guid dot2dId = doc.Objects.AddTextDot(dot1, atts);
              group2d.Add(dot2dId);
              Guid dot3dId = doc.Objects.AddTextDot(dot2, atts);
              group3d.Add(dot3dId);
            }
          }

          doc.Groups.Add(group2d);
          doc.Groups.Add(group3d);
        }
      }

      // Settings are written only when the command gets here, so a cancel at any earlier prompt
      // keeps the previously saved values.
      doc.Views.Redraw();

      //Save Settings
      Settings.SetBool("SplitSeams", !parameters.PreserveTopology);
      Settings.SetBool("PreserveBoundary", boundary.CurrentValue);
      Settings.SetBool("Material", parameters.Algorithm == SquishFlatteningAlgorithm.MaterialModel);
      Settings.SetBool("Outside", outside.CurrentValue);
      Settings.SetBool("Decorate", decorate.CurrentValue);
      Settings.SetInteger("Deformation", DeformationListIndex);

      return Result.Success;
    }

    /// <summary>
    /// Asks which custom set to edit, then loops on its four coefficients until Enter, saves them
    /// under child settings Custom0 to Custom2 and sets deformation to 5 plus the set index. On
    /// cancel or any unexpected result, deformation is left as it was and nothing is saved.
    /// </summary>
    Result GetCustomOptionsSetter(ref int deformation)
    {
      GetOption go = new GetOption();
      go.SetCommandPrompt("Select the custom settings you want to modify");

      int cA = go.AddOption("A");
      int cB = go.AddOption("B");
      int cC = go.AddOption("C");
      go.Get();

      if (go.CommandResult() != Result.Success)
        return Result.Failure;

      if (go.Result() != GetResult.Option)
        return Result.Failure;

      CommandLineOption option = go.Option();
      if (null == option)
        return Result.Failure;

      int customIndex = 0;
      if (cA == option.Index) customIndex = 0;
      else if (cB == option.Index) customIndex = 1;
      else if (cC == option.Index) customIndex = 2;
      else return Result.Failure;

      // AddChild makes the set exist for later TryGetChild reads; values not yet stored default to
      // 1.0.
      PersistentSettings ps = Settings.AddChild(string.Format("Custom{0}", customIndex));

      double sBoundaryStretchC = ps.GetDouble("BoundaryStretchC", 1.0);
      double sBoundaryCompressC = ps.GetDouble("BoundaryCompressC", 1.0);
      double sInteriorStretchC = ps.GetDouble("InteriorStretchC", 1.0);
      double sInteriorCompressC = ps.GetDouble("InteriorCompressC", 1.0);

      OptionDouble odBoundaryStretchC = new OptionDouble(sBoundaryStretchC);
      OptionDouble odBoundaryCompressC = new OptionDouble(sBoundaryCompressC);
      OptionDouble odInteriorStretchC = new OptionDouble(sInteriorStretchC);
      OptionDouble odInteriorCompressC = new OptionDouble(sInteriorCompressC);

      // Each edit updates its OptionDouble in place and re-prompts; only Enter leaves the loop.
      for (; ; )
      {
        GetOption getOpt = new GetOption();
        switch (customIndex)
        {
          case 0:
            getOpt.SetCommandPrompt("CustomA Settings");
            break;
          case 1:
            getOpt.SetCommandPrompt("CustomB Settings");
            break;
          case 2:
            getOpt.SetCommandPrompt("CustomC Settings");
            break;
        }

        getOpt.AddOptionDouble("BndStretch", ref odBoundaryStretchC);
        getOpt.AddOptionDouble("BndCompress", ref odBoundaryCompressC);
        getOpt.AddOptionDouble("InteriorStretch", ref odInteriorStretchC);
        getOpt.AddOptionDouble("InteriorCompress", ref odInteriorCompressC);
        getOpt.AcceptNothing(true);

        getOpt.Get();

        // Returning here skips the saves below, so edits to this set are discarded.
        if (getOpt.CommandResult() != Result.Success)
          return getOpt.CommandResult();
        
        if (getOpt.Result() == GetResult.Nothing)
          break;
      }

      ps.SetDouble("BoundaryStretchC", odBoundaryStretchC.CurrentValue);
      ps.SetDouble("BoundaryCompressC", odBoundaryCompressC.CurrentValue);
      ps.SetDouble("InteriorStretchC", odInteriorStretchC.CurrentValue);
      ps.SetDouble("InteriorCompressC", odInteriorCompressC.CurrentValue);

      deformation = customIndex + 5;

      return Result.Success;
    }

    /// <summary>
    /// Sorted ascending by e, the absolute percent change; d keeps the sign, and P2 and P3 are the
    /// 2-D and 3-D midpoints. Against null an entry ranks higher, and against a non-ErrPt object it
    /// ranks equal.
    /// </summary>
    struct ErrPt : IComparable<ErrPt>, IComparable
    { public Point3d P2, P3; public double d, e; public int CompareTo(ErrPt other) { double diff = e - other.e; return diff < 0.0 ? -1 : diff > 0.0 ? 1 : 0; } public int CompareTo(object obj) { return (obj == null) ? 1 : (!(obj is ErrPt)) ? 0 : CompareTo((ErrPt)obj); } }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestSquishBackCSCommand : Command
  {
    public override string EnglishName { get { return "TestSquishBackCS"; } }

    /// <summary>
    /// Custom filter so only geometry Squisher reports as a squished 2-D pattern can be picked; the
    /// whole object's geometry is checked before the picked piece's geometry.
    /// </summary>
    private static bool Get2dPatternObjectGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
    {
      GeometryBase g = rhObject.Geometry;
      if (null != g)
        return Squisher.Is2dPatternSquished(g);

      if (null != geometry)
        return Squisher.Is2dPatternSquished(geometry);

      return false;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The first pass allows preselection; if the picked object is not a squished pattern, a
      // second prompt follows without preselection, and a second failure cancels.
      bool repeatOnce = true;
      GeometryBase pattern = null;
      while (true)
      {
        GetObject go = new GetObject();
        go.SetCustomGeometryFilter(Get2dPatternObjectGeometryFilter);
        go.SetCommandPrompt("Select 2-D pattern surface or mesh");
        go.GeometryFilter = ObjectType.Surface | ObjectType.Mesh;
        go.EnablePreSelect(repeatOnce, true);
        GetResult result1 = go.Get();
        if (go.CommandResult() != Result.Success)
          return go.CommandResult();
        if (result1 == GetResult.Object)
        {
          ObjRef objref = go.Object(0);
          if (null != objref)
          {
            pattern = objref.Geometry();
            if (Squisher.Is2dPatternSquished(pattern))
              break;

            // The hint is printed only for a pick made at this prompt.
            if (go.ObjectsWerePreselected == false)
              Rhino.RhinoApp.WriteLine("Select a 2-D pattern made with the {0} command.", TestSquishCSCommand.EnglishCommandName);

            if (repeatOnce)
              repeatOnce = false;
            else
              return Result.Cancel;
          }
        }
      }

      if (null == pattern)
        return Result.Cancel;

      List<GeometryBase> marks = new List<GeometryBase>();
      List<ObjectAttributes> sourceAttributes = new List<ObjectAttributes>();
      // The first pass accepts preselected marks; after that the prompt repeats without them until
      // at least one mark is chosen.
      bool preselect = true;
      while (true)
      {
        GetObject go = new GetObject();
        go.SetCommandPrompt("Select curves and points on 2-D pattern");
        go.GeometryFilter = (ObjectType.Curve | ObjectType.Point | ObjectType.PointSet | ObjectType.TextDot);
        go.EnablePreSelect(preselect, true);
        GetResult result = go.GetMultiple(1, 0);
        if (go.CommandResult() != Result.Success)
          return go.CommandResult();
        if (result == GetResult.Object)
        {
          marks.Capacity = go.ObjectCount;
          for (int i = 0; i < go.ObjectCount; i++)
          {
            ObjRef objref = go.Object(i);
            // The first matching kind wins: curve, then point, point cloud and text dot.
            GeometryBase geometry = objref.Curve();
            if (null == geometry) geometry = objref.Point();
            if (null == geometry) geometry = objref.PointCloud();
            if (null == geometry) geometry = objref.TextDot();

            if (null != geometry)
            {
              ObjectAttributes attr = null;
              marks.Add(geometry);
              RhinoObject obj = objref.Object();
              if (null != obj)
              {
                attr = obj.Attributes;
                if (null != attr)
                  attr.ObjectId = Guid.Empty;
              }
              sourceAttributes.Add(attr);
            }
          }
        }

        if (marks.Count > 0)
        {
          break;
        }
        preselect = false;
      }

      if (marks.Count <= 0)
        return Result.Cancel;

      // Results are matched to sourceAttributes by position below.
      IEnumerable<GeometryBase> sqback = Squisher.SquishBack2dMarks(pattern, marks);

      if (null == sqback)
        return Result.Cancel;

      // index also advances past null results, so the match with sourceAttributes stays by
      // position.
      int index = 0;
      foreach (GeometryBase g in sqback)
      {
        if (null != g)
        {
          ObjectAttributes attr = sourceAttributes[index];
          if (null == attr)
            attr = doc.CreateDefaultAttributes();
          doc.Objects.Add(g, attr);
        }
        index++;
      }
      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestEnableCloudZooCommand : Rhino.Commands.Command
  {
    public override string EnglishName { get { return "TestEnableCloudZoo"; } }

    /// <summary>
    /// Requests plug-in settings for the running Rhino application's id with false as the second
    /// argument and returns Success without using the result.
    /// </summary>
    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      Guid plugInId = Rhino.RhinoApp.CurrentRhinoId;
      Rhino.PlugIns.PlugIn.GetPluginSettings(plugInId, false);
      
      return Result.Success;
    }
  }
}
