/*
 * Builds or edits a Rhino leader annotation from an optional incoming leader, curve, text, plane
 * and three groups of annotation settings, then outputs the result along with values read back
 * from it. The static constructor defines seven inputs and seven outputs once for all instances.
 * SolveInstance reads and writes them by position, so the order of each array must match the order
 * of those reads and writes. A supplied curve is flattened onto a plane and turned into leader
 * points, and any settings value left null keeps the leader's current value. The edited leader is
 * then checked for a usable curve style and text orientation before any output is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Kernel.Parameters;
using Rhino.Geometry;
using Rhino.DocObjects;
using Grasshopper.Rhinoceros.Annotations;
using static IOComponents.ZuiComponent;

namespace IOComponents.ModelAttributes
{
  public class Component_Leader : ZuiComponent
  {
    #region Public Constructors
    public Component_Leader()
      : base("Leader", "Leader", "Leader", ModuleOptions.ComponentsCategory, "Annotations" )
    {
    }
    #endregion

    #region Public Properties
    public override GH_Exposure Exposure => GH_Exposure.primary;
    /// <summary>
    /// Grasshopper identifies this component by this GUID in saved definitions, so changing it
    /// breaks files that already contain the component.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{c9b4ad52-1e01-4317-bbde-3ababcc31bea}");
    protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("LeaderAttribute");

    #endregion

    #region Public Methods
    /// <summary>
    /// Runs once for the type, so every instance shares these definitions; all inputs are optional,
    /// and the Plane input and the Curve and Plane outputs start hidden.
    /// </summary>
    static Component_Leader()
    {
      inputs = new[]
      {
        new ParamDefinition(new Param_Leader() { Name = "Leader", NickName = "L", Description = "The Rhino leader", Optional= true }, ParamRelevance.Binding),
        new ParamDefinition(new Param_Curve() { Name = "Curve", NickName = "C", Description = "The curve used to convert into a leader", Optional = true },ParamRelevance.Binding),
        new ParamDefinition(new Param_String() { Name = "Text", NickName = "T", Description = "The text used for the leader", Optional = true },ParamRelevance.Binding),
        new ParamDefinition(new Param_Plane() { Name = "Plane", NickName = "P", Description = "Plane that this annotation lies on. If a plane is not provided, a plane will try to be constructed that best fits the points that defines the leader.", Optional = true, Hidden=true },ParamRelevance.Primary),
        new ParamDefinition(new Param_AnnotationTextSettings() { Name = "Text Settings", NickName = "Ts", Description = "Text Settings" , Optional = true},ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationArrowSettings() { Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings", Optional = true },ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationLeaderSettings() { Name = "Leader Settings", NickName = "Ls", Description = "Leader Settings", Optional = true },ParamRelevance.Secondary),
      };

      outputs = new[]
      {
        new ParamDefinition(new Param_Leader() { Name = "Leader", NickName = "L", Description = "The Rhino leader"},ParamRelevance.Binding),
        new ParamDefinition(new Param_Curve() { Name = "Curve", NickName = "C", Description = "The curve used to convert into a leader", Hidden = true },ParamRelevance.Binding),
        new ParamDefinition(new Param_String() { Name = "Text", NickName = "T", Description = "The text used for the leader"},ParamRelevance.Binding),
        new ParamDefinition(new Param_Plane() { Name = "Plane", NickName = "P", Description = "Plane that this annotation lies on. If a plane is not provided, a plane will try to be constructed that best fits the points that defines the leader.", Hidden = true },ParamRelevance.Primary),
        new ParamDefinition(new Param_AnnotationTextSettings() { Name = "Text Settings", NickName = "Ts", Description = "Text Settings" },ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationArrowSettings() { Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings"},ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationLeaderSettings() { Name = "Leader Settings", NickName = "Ls", Description = "Leader Settings" },ParamRelevance.Secondary),
      };
    }

    /// <summary>
    /// Both overrides return the shared static arrays directly.
    /// </summary>
    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Each read below advances this index and takes its parameter name from inputs in turn, so
      // reordering the input definitions changes which parameter each typed read targets.
      var i = 0;

      // Only the leader read can stop the solve, and when it reports failure nothing is output;
      // the other reads ignore their results and leave their variables empty when no data arrives.
      if (!TryGetData<GH_Leader>(DA, inputs[i++].Param.Name, out var _leader))
      {
        return;
      }
      TryGetData<Curve>(DA, inputs[i++].Param.Name, out var m_curve);
      TryGetData<string>(DA, inputs[i++].Param.Name, out var text);
      TryGetData<Plane>(DA, inputs[i++].Param.Name, out var plane);
      TryGetData<GH_AnnotationTextSettings>(DA, inputs[i++].Param.Name, out var _textSettings);
      TryGetData<GH_AnnotationArrowSettings>(DA, inputs[i++].Param.Name, out var _arrowSettings);
      TryGetData<GH_AnnotationLeaderSettings>(DA, inputs[i++].Param.Name, out var _leaderSettings);

      List<Point3d> leaderPts = new List<Point3d>();
      Curve leaderCurve = null;
      {
        // With a curve but no plane, a planar curve supplies its own plane within document
        // tolerance, and a non-planar curve falls back to the world XY plane.
        if (m_curve is not null && plane is null)
        {
          Plane m_plane = Plane.WorldXY;
          if (m_curve.TryGetPlane(out m_plane, DocumentTolerance()))
            plane = m_plane;
          else
            plane = Plane.WorldXY;
        }

        // Projection flattens the curve onto the chosen plane so all leader points lie in it. For
        // example, a 3D polyline with varying Z projected to world XY keeps its X and Y values and
        // gets Z = 0. Without a curve, leaderCurve stays null and leaderPts stays empty.
        var m_projCrv = m_curve is not null ? Curve.ProjectToPlane(m_curve, plane ?? Plane.WorldXY) : null;
        if(m_projCrv is not null)
        {
          leaderCurve = m_projCrv;
          // Polylines keep their vertices. Non-rational cubic curves use their control points
          // directly; other non-cubic or rational curves are refit to degree 3 within document
          // tolerance so the control points can drive a spline leader.
          if (m_projCrv.IsPolyline())
            leaderPts.AddRange(m_projCrv.ToPolyline(DocumentTolerance(), DocumentAngleTolerance(), 0.1, 0)?.ToPolyline());
          else if (m_projCrv.Degree == 3 && !m_projCrv.ToNurbsCurve().IsRational)
            leaderPts.AddRange(m_projCrv.ToNurbsCurve()?.Points.Select(pt => pt.Location));
          else
          {
            // Reached when the projected curve is neither a polyline nor a non-rational cubic. Its
            // NURBS form is checked again, and if that form is still not a non-rational cubic, the
            // curve is refit so the leader gets degree 3 control points.
            var m_nurbs = m_projCrv.ToNurbsCurve();
            if (m_nurbs.Degree != 3 || m_nurbs.IsRational)
            {
              var m_fit = m_projCrv.Fit(3, DocumentTolerance(), DocumentAngleTolerance());
              leaderPts.AddRange(m_fit.ToNurbsCurve()?.Points.Select(pt => pt.Location));
            }
            else
              leaderPts.AddRange(m_nurbs.Points.Select(pt => pt.Location));
          }
        }
      }

      // This fresh leader on the chosen plane, or on world XY, is used only when no incoming
      // leader is present, so the Plane input does not replace the plane of a supplied leader.
      var leader = new Leader() { Plane = plane ?? Plane.WorldXY };
      var m_leader = _leader?.DuplicateLeader() ?? new GH_Leader(leader);
      // The text is set here and assigned again after the settings are applied.
      m_leader.Value.PlainText = text ?? m_leader.Value.PlainText;
      // With no Curve input leaderPts is empty, so the incoming leader's points are kept.
      m_leader.Value.Points3D = leaderPts.Count > 0 ? leaderPts.ToArray() : m_leader.Value.Points3D;
      // The style is Spline only when a curve was supplied and its projection is not a polyline.
      // With no curve, leaderCurve?.IsPolyline() is null, and null == false is false, so the style
      // becomes Polyline even for an incoming spline leader. A curve type from Leader Settings
      // overrides this below.
      m_leader.Value.LeaderCurveStyle = leaderCurve?.IsPolyline() == false ? DimensionStyle.LeaderCurveStyle.Spline : DimensionStyle.LeaderCurveStyle.Polyline;

      // Each text setting left null keeps the leader's current value. The mask uses the viewport
      // colour exactly when the resulting mask colour source is BackgroundColor, whether that
      // source came from this input or was already on the leader.
      if(_textSettings is not null)
      {
        m_leader.Value.Font = _textSettings.Font?.Value ?? m_leader.Value.Font;
        m_leader.Value.TextHeight = _textSettings.TextHeight ?? m_leader.Value.TextHeight;
        m_leader.Value.MaskEnabled = _textSettings.DrawTextMask ?? m_leader.Value.MaskEnabled;
        m_leader.Value.MaskColor = _textSettings.MaskColor ?? m_leader.Value.MaskColor;
        m_leader.Value.MaskColorSource = _textSettings.MaskColorSource ?? m_leader.Value.MaskColorSource;
        m_leader.Value.MaskFrame = _textSettings.MaskFrame ?? m_leader.Value.MaskFrame;
        m_leader.Value.MaskOffset = _textSettings.MaskOffset ?? m_leader.Value.MaskOffset;
        m_leader.Value.TextIsWrapped = _textSettings.TextIsWrapped ?? m_leader.Value.TextIsWrapped;
        m_leader.Value.FormatWidth = _textSettings.WrappingWidth ?? m_leader.Value.FormatWidth;
        m_leader.Value.LeaderTextHorizontalAlignment = _textSettings.TextHorizontalAlignment ?? m_leader.Value.LeaderTextHorizontalAlignment;
        m_leader.Value.LeaderTextVerticalAlignment = _textSettings.TextVerticalAlignment ?? m_leader.Value.LeaderTextVerticalAlignment;
        if(m_leader.Value.MaskColorSource == DimensionStyle.MaskType.BackgroundColor)
          m_leader.Value.MaskUsesViewportColor = true;
        else
          m_leader.Value.MaskUsesViewportColor = false;
      }
      if(_arrowSettings is not null)
      {
        // Overwrites exisiting arrow type from table
        m_leader.Value.LeaderArrowType = _arrowSettings.LeaderArrow?.ArrowType ?? m_leader.Value.LeaderArrowType;
        m_leader.Value.LeaderArrowSize = _arrowSettings.LeaderArrowSize ?? m_leader.Value.LeaderArrowSize;
      }
      // Applied after the text settings, so alignments given here replace those from Text
      // Settings, and a curve type given here replaces the style derived from the curve.
      if(_leaderSettings is not null)
      {
        m_leader.Value.LeaderContentAngleStyle = _leaderSettings.LeaderContentAngleType ?? m_leader.Value.LeaderContentAngleStyle;
        m_leader.Value.LeaderHasLanding = _leaderSettings.LeaderHasLanding ?? m_leader.Value.LeaderHasLanding;
        m_leader.Value.LeaderLandingLength = _leaderSettings.LeaderLandingLength ?? m_leader.Value.LeaderLandingLength;
        m_leader.Value.LeaderCurveStyle = _leaderSettings.LeaderCurveType ?? m_leader.Value.LeaderCurveStyle;
        m_leader.Value.LeaderTextHorizontalAlignment = _leaderSettings.LeaderTextHorizontalAlignment ?? m_leader.Value.LeaderTextHorizontalAlignment;
        m_leader.Value.LeaderTextVerticalAlignment = _leaderSettings.LeaderTextVerticalAlignment ?? m_leader.Value.LeaderTextVerticalAlignment;
      }

      // Unlike the earlier assignment, this one falls back to the incoming leader's text rather
      // than the copy's; with neither text nor a leader, the text becomes null.
      m_leader.Value.PlainText = text ?? _leader?.Value?.PlainText;
      // Wrapping is redone only when the incoming leader was wrapped; a TextIsWrapped flag from
      // Text Settings alone does not trigger it.
      if(_leader?.Value?.TextIsWrapped == true)
      {
        m_leader.Value.WrapText();
      }
      // A curve style of None, or a value outside the enum, which can arrive through Leader
      // Settings, raises a warning and ends the solve before any output is set.
      if(!Enum.IsDefined(typeof(DimensionStyle.LeaderCurveStyle), m_leader.Value.LeaderCurveStyle) || m_leader.Value.LeaderCurveStyle == DimensionStyle.LeaderCurveStyle.None)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{(int)m_leader.Value.LeaderCurveStyle}' is not a valid leader curve type value");
        return;
      }
      // A Rotated content angle is rejected the same way as an undefined value.
      if(!Enum.IsDefined(typeof(DimensionStyle.LeaderContentAngleStyle), m_leader.Value.LeaderContentAngleStyle) || m_leader.Value.LeaderContentAngleStyle == DimensionStyle.LeaderContentAngleStyle.Rotated)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{(int)m_leader.Value.LeaderContentAngleStyle}' is not a valid text orientation value");
        return;
      }

      // These output settings are read back from the edited leader, so its values take precedence
      // over the inputs. TextGap and FitText have no leader counterpart and pass through from the
      // input, and they are null when no Text Settings arrived.
      var m_textSettings = new GH_AnnotationTextSettings.Attributes
      {
        Font = new Grasshopper.Rhinoceros.GH_ModelFont(m_leader?.Value?.Font) ?? _textSettings?.Font,
        TextHeight = m_leader?.Value?.TextHeight ?? _textSettings?.TextHeight,
        TextGap = _textSettings?.TextGap,
        DrawTextMask = m_leader?.Value?.MaskEnabled ?? _textSettings?.DrawTextMask,
        MaskColor = m_leader?.Value?.MaskColor ?? _textSettings?.MaskColor,
        MaskColorSource = m_leader?.Value?.MaskColorSource ?? _textSettings?.MaskColorSource,
        MaskFrame = m_leader?.Value?.MaskFrame ?? _textSettings?.MaskFrame,
        MaskOffset = m_leader?.Value?.MaskOffset ?? _textSettings?.MaskOffset,
        TextHorizontalAlignment = m_leader?.Value?.LeaderTextHorizontalAlignment ?? _textSettings?.TextHorizontalAlignment,
        TextVerticalAlignment = m_leader?.Value?.LeaderTextVerticalAlignment ?? _textSettings?.TextVerticalAlignment,
        FitText = _textSettings?.FitText,
        TextIsWrapped = m_leader?.Value?.TextIsWrapped ?? _textSettings?.TextIsWrapped,
        WrappingWidth = m_leader?.Value?.FormatWidth ?? _textSettings?.WrappingWidth
      };
      // Arrow1, Arrow2, ArrowSize, FitArrow and DimensionInline pass straight through from the
      // Arrow Settings input; only the leader arrow type and size are taken from the leader.
      var m_arrowSettings = new GH_AnnotationArrowSettings.Attributes
      {
        Arrow1 = _arrowSettings?.Arrow1,
        Arrow2 = _arrowSettings?.Arrow2,
        // Overwrites exisiting arrow type from table
        LeaderArrow = m_leader.Value?.LeaderArrowType ?? _arrowSettings?.LeaderArrow,
        ArrowSize = _arrowSettings?.ArrowSize,
        LeaderArrowSize = m_leader?.Value?.LeaderArrowSize ?? _arrowSettings?.LeaderArrowSize,
        FitArrow = _arrowSettings?.FitArrow,
        DimensionInline = _arrowSettings?.DimensionInline,
      };
      // Every leader setting is read back from the edited leader, which already holds any Leader
      // Settings values applied above.
      var m_leaderSettings = new GH_AnnotationLeaderSettings.Attributes
      {
        LeaderCurveType = m_leader?.Value?.LeaderCurveStyle ?? _leaderSettings?.LeaderCurveType,
        LeaderHasLanding = m_leader?.Value?.LeaderHasLanding ?? _leaderSettings?.LeaderHasLanding,
        LeaderLandingLength = m_leader?.Value?.LeaderLandingLength ?? _leaderSettings?.LeaderLandingLength,
        LeaderContentAngleType = m_leader?.Value?.LeaderContentAngleStyle ?? _leaderSettings?.LeaderContentAngleType,
        LeaderTextHorizontalAlignment = m_leader?.Value?.LeaderTextHorizontalAlignment ?? _leaderSettings?.LeaderTextHorizontalAlignment,
        LeaderTextVerticalAlignment = m_leader?.Value?.LeaderTextVerticalAlignment ?? _leaderSettings?.LeaderTextVerticalAlignment
      };

      // The writes follow the order of the output definitions, so the two must change together.
      int o = 0;
      TrySetData<GH_Leader>(DA, outputs[o++].Param.Name, () => m_leader);
      // This output comes from the leader's Curve property, not from the Curve input.
      TrySetData<NurbsCurve>(DA, outputs[o++].Param.Name, () => m_leader.Value.Curve);
      TrySetData<string>(DA, outputs[o++].Param.Name, () => m_leader.Value.PlainText);
      TrySetData<Plane>(DA, outputs[o++].Param.Name, () => m_leader.Value.Plane);
      TrySetData <GH_AnnotationTextSettings.Attributes>(DA, outputs[o++].Param.Name, () => m_textSettings);
      TrySetData <GH_AnnotationArrowSettings.Attributes>(DA, outputs[o++].Param.Name, () => m_arrowSettings);
      TrySetData <GH_AnnotationLeaderSettings.Attributes>(DA, outputs[o++].Param.Name, () => m_leaderSettings);
    }
    #endregion

    #region Private Fields
    /// <summary>
    /// Built once in the static constructor and shared by every instance of the component.
    /// </summary>
    private static readonly ParamDefinition[] inputs;
    private static readonly ParamDefinition[] outputs;
    #endregion
  }
}
