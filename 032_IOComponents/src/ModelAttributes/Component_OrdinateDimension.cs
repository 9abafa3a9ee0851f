/*
 * Builds a Rhino ordinate dimension on a Grasshopper canvas, either from scratch or by taking an
 * incoming dimension and replacing any of its properties. SolveInstance reads the inputs in the
 * order of the inputs array. Any input left empty falls back to the incoming dimension, or else to
 * a fixed default. If only one of the feature point and leader point is known, the other is
 * derived from it on the base plane. Style overrides from the incoming dimension are layered with
 * the text, units and tolerance settings inputs. The outputs then break the new dimension back
 * into its parts, in the order of the outputs array.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes;

/// <summary>
/// A component that builds an ordinate dimension and also deconstructs it. Every input can be left
/// empty, so the same component can create a dimension, edit one or just read one.
/// </summary>
public class Component_OrdinateDimension : ZuiComponent
{
    /// <summary>
    /// SolveInstance reads these by position with a running index, so reordering this array changes
    /// which variable each input lands in. Every input is optional, and empty ones fall back to
    /// values taken from the first input.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
        new ParamDefinition(new Param_OrdinateDimension
        {
            Name = "Ordinate Dimension",
            NickName = "O",
            Description = "The Rhino ordinate dimension",
            Optional = true
        }, ParamRelevance.Binding),
        new ParamDefinition(new Param_Plane
        {
            Name = "Plane",
            NickName = "P",
            Description = "The base plane from which the dimension is measured from.",
            Optional = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer
        {
            Name = "Direction",
            NickName = "D",
            Description = $"Measurement Direction: \r\n" +
                $"{OrdinateDimension.MeasuredDirection.X:D}) Base Plane X-axis\r\n" +
                $"{OrdinateDimension.MeasuredDirection.Y:D}) Base Plane Y-axis\r\n",
            Optional = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Point
        {
            Name = "Feature Location",
            NickName = "Fl",
            Description = "The location of the dimensioned feature.",
            Optional = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Point
        {
            Name = "Dimension Location",
            NickName = "Dl",
            Description = "The location of the endpoint of the ordinate dimension leader",
            Optional = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Offset 1",
            NickName = "K1",
            Description = "Offset distance to the first jog (ie. kink) in the leader",
            Optional = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Offset 2",
            NickName = "K2",
            Description = "Offset distance to the second jog (ie. kink) in the leader",
            Optional = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_String()
        {
            Name = "Text Override",
            NickName = "T",
            Description = "Dimension text. If left empty the measured distance to the base point will be used.",
            Optional = true
        }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationTextSettings
        {
            Name = "Text Settings",
            NickName = "Ts",
            Description = "Text Settings",
            Optional = true
        }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationUnitsSettings()
        {
            Name = "Units Settings",
            NickName = "Us",
            Description = "Units Settings",
            Optional = true,
        }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationToleranceSettings
        {
            Name = "Tolerance Settings",
            NickName = "Ts",
            Description = "Tolerance Settings",
            Optional = true,
        }, ParamRelevance.Secondary)
    };
    /// <summary>
    /// These mirror the inputs and are written by position in SolveInstance, so this order must
    /// stay in step with the TrySetData calls there.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
        new ParamDefinition(new Param_OrdinateDimension()
        {
            Name = "Ordinate Dimension",
            NickName = "O",
            Description = "The Rhino ordinate dimension",
        }, ParamRelevance.Binding),
        new ParamDefinition(new Param_Plane
        {
            Name = "Plane",
            NickName = "P",
            Description = "The base plane from which the dimension is measured from.",
            Hidden = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer
        {
            Name = "Direction",
            NickName = "D",
            Description = $"Measurement Direction: \r\n" +
                $"{OrdinateDimension.MeasuredDirection.X:D}) Base Plane X-axis\r\n" +
                $"{OrdinateDimension.MeasuredDirection.Y:D}) Base Plane Y-axis\r\n",
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Point
        {
            Name = "Feature Location",
            NickName = "Fl",
            Description = "The location of the dimensioned feature.",
            Optional = true,
            Hidden = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Point
        {
            Name = "Dimension Location",
            NickName = "Dp",
            Description = "The location of the endpoint of the ordinate dimension leader",
            Hidden = true
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Offset 1",
            NickName = "K1",
            Description = "Offset distance to the first jog (ie. kink) in the leader",
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Offset 2",
            NickName = "K2",
            Description = "Offset distance to the second jog (ie. kink) in the leader"
        }, ParamRelevance.Primary),
        new ParamDefinition(new Param_String()
        {
            Name = "Text Override",
            NickName = "T",
            Description = "Dimension text. If left empty the measured distance to the base point will be used."
        }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationTextSettings
        {
            Name = "Text Settings",
            NickName = "Ts",
            Description = "Text Settings",
        }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationUnitsSettings()
        {
            Name = "Units Settings",
            NickName = "Us",
            Description = "Units Settings",
        }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_AnnotationToleranceSettings
        {
            Name = "Tolerance Settings",
            NickName = "Ts",
            Description = "Tolerance Settings",
        }, ParamRelevance.Secondary)
    };
    public override GH_Exposure Exposure => GH_Exposure.primary;
    /// <summary>
    /// Grasshopper uses this GUID to identify the component in saved definitions, so it must not
    /// change.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{ffc6bd57-414f-49e6-999e-4c94ec8fa69f}");
    protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("OrdinateDimension");
    public Component_OrdinateDimension() : base("Ordinate Dimension", "Ordinate Dimension", "Ordinate Dimension", ModuleOptions.ComponentsCategory, "Annotations")
    {
    }

    /// <summary>
    /// Both properties hand the shared static arrays to the base class. Every instance therefore
    /// uses the same parameter definitions.
    /// </summary>
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
        int ipC = 0;
        // If reading the first input fails, the solve returns before any output is set.
        if (!TryGetData<GH_OrdinateDimension>(DA, inputs[ipC++].Param.Name, out var m_ordinate_dimension))
            return;
        // The later ??= steps show these values arrive nullable and stay null when an input gives
        // nothing. That null is what lets each one fall back to the incoming dimension.
        TryGetData<Plane>(DA, inputs[ipC++].Param.Name, out var plane);
        TryGetData<OrdinateDimension.MeasuredDirection>(DA, inputs[ipC++].Param.Name, out var direction);
        TryGetData<Point3d>(DA, inputs[ipC++].Param.Name, out var argument_pt);
        TryGetData<Point3d>(DA, inputs[ipC++].Param.Name, out var leader_pt);
        TryGetData<double>(DA, inputs[ipC++].Param.Name, out var offset_1);
        TryGetData<double>(DA, inputs[ipC++].Param.Name, out var offset_2);
        TryGetData<string>(DA, inputs[ipC++].Param.Name, out var pt);
        TryGetData<GH_AnnotationTextSettings>(DA, inputs[ipC++].Param.Name, out var text_attributes);
        TryGetData<GH_AnnotationUnitsSettings>(DA, inputs[ipC++].Param.Name, out var units_attributes);
        TryGetData<GH_AnnotationToleranceSettings>(DA, inputs[ipC++].Param.Name, out var tolerance_attributes);
        OrdinateDimension m_ordinate = null;
        // Fallback order is the input, then the incoming dimension's value, then a default. The
        // plane defaults to WorldXY and the direction defaults to X.
        plane ??= m_ordinate_dimension?.Value?.Plane ?? Plane.WorldXY;
        direction ??= m_ordinate_dimension?.Value?.Direction ?? OrdinateDimension.MeasuredDirection.X;
        // DefPoint and LeaderPoint are 2D coordinates in the incoming dimension's own plane. They
        // are mapped to world points with that plane, not with the resolved plane above. The type
        // pattern also skips the mapping when there is no incoming dimension.
        argument_pt ??= m_ordinate_dimension?.Value?.DefPoint is Point2d p1 ? m_ordinate_dimension.Value.Plane.PointAt(p1.X, p1.Y) : (Point3d?)null;
        leader_pt ??= m_ordinate_dimension?.Value?.LeaderPoint is Point2d p2 ? m_ordinate_dimension.Value.Plane.PointAt(p2.X, p2.Y) : (Point3d?)null;
        // When only the feature point is known, the leader point is derived from it. The point is
        // projected onto the plane and one plane coordinate is zeroed.
        if (argument_pt != null && leader_pt == null)
        {
            // If the projection fails, the leader point simply equals the feature point. Example:
            // on WorldXY with direction X, a feature at (3,5,0) gives u=3 and v=5, so the leader
            // lands at (3,0,0).
            if (plane.Value.ClosestParameter(argument_pt.Value, out var arg_u, out var arg_v))
            {
                var leader_u = arg_u;
                var leader_v = arg_v;
                switch (direction)
                {
                    case OrdinateDimension.MeasuredDirection.X:
                        {
                            leader_v = 0;
                            break;
                        }
                    case OrdinateDimension.MeasuredDirection.Y:
                        {
                            leader_u = 0;
                            break;
                        }
                    // Any other direction value keeps both coordinates, so the derived point is
                    // just the projection onto the plane.
                    default: break;
                }
                leader_pt = plane.Value.PointAt(leader_u, leader_v);
            }
            else
                leader_pt = argument_pt;
        }
        else if (argument_pt == null && leader_pt != null)
        {
            // This is the same derivation in reverse: the feature point is built from the leader
            // point. For direction Y, a leader at (3,5,0) on WorldXY gives a feature point at
            // (0,5,0).
            if (plane.Value.ClosestParameter(leader_pt.Value, out var leader_u, out var leader_v))
            {
                var arg_u = leader_u;
                var arg_v = leader_v;
                switch (direction)
                {
                    case OrdinateDimension.MeasuredDirection.X:
                        {
                            arg_v = 0;
                            break;
                        }
                    case OrdinateDimension.MeasuredDirection.Y:
                        {
                            arg_u = 0;
                            break;
                        }
                    default: break;
                }
                argument_pt = plane.Value.PointAt(arg_u, arg_v);
            }
            else
                argument_pt = leader_pt;
        }
        else if (argument_pt == null && leader_pt == null)
        {
            // With neither point known, both sit at the plane origin. The dimension then has zero
            // length, but it can still be built.
            leader_pt = argument_pt = plane.Value.Origin;
        }
        // Kink offsets default to 0 when neither the input nor an incoming dimension supplies one.
        offset_1 = offset_1 ?? m_ordinate_dimension?.Value.KinkOffset1 ?? 0;
        offset_2 = offset_2 ?? m_ordinate_dimension?.Value.KinkOffset2 ?? 0;
        // The base point is always the resolved plane's origin. Distances are therefore measured
        // from that origin, and no input sets the base point separately.
        m_ordinate = new OrdinateDimension(plane.Value, direction.Value, plane.Value.Origin, argument_pt.Value, leader_pt.Value, offset_1.Value, offset_2.Value);
        // Overrides start as the incoming dimension's overrides and are null when there is none.
        // Text, units and tolerance settings then each get it by reference in that order, so each
        // one may change or replace what came before.
        var overrides = m_ordinate_dimension?.GetOverrides();
        text_attributes?.GetDimensionStyle(ref overrides);
        units_attributes?.GetDimensionStyle(ref overrides);
        tolerance_attributes?.GetDimensionStyle(ref overrides);
        // The new dimension is wrapped first so the combined overrides can be attached through the
        // Grasshopper goo type.
        var m_dimension = new GH_OrdinateDimension(m_ordinate);
        m_dimension.SetOverrides(overrides);
        // Text from the input wins. Otherwise the incoming dimension's user text is kept, and the
        // text is null when there is neither.
        m_dimension.Value.PlainText = pt ?? m_ordinate_dimension?.Value?.PlainUserText;
        // Text wrapping is only carried over from an incoming dimension, since no input controls
        // it.
        if (m_ordinate_dimension?.Value?.TextIsWrapped is true)
            m_dimension.Value.WrapText();
        // Outputs are written by position with their own counter, matching the order of the
        // outputs array. Each value is passed to TrySetData as a delegate.
        int opC = 0;
        TrySetData(DA, outputs[opC++].Param.Name, () => m_dimension);
        TrySetData(DA, outputs[opC++].Param.Name, () => m_dimension.Value.Plane);
        TrySetData(DA, outputs[opC++].Param.Name, () => m_dimension.Value.Direction);
        // DefPoint and LeaderPoint are stored in plane coordinates. PointAt turns them back into
        // world points, so they can round-trip with the point inputs.
        TrySetData(DA, outputs[opC++].Param.Name, () => m_dimension.Value.Plane.PointAt(m_dimension.Value.DefPoint.X, m_dimension.Value.DefPoint.Y));
        TrySetData(DA, outputs[opC++].Param.Name, () => m_dimension.Value.Plane.PointAt(m_dimension.Value.LeaderPoint.X, m_dimension.Value.LeaderPoint.Y));
        TrySetData(DA, outputs[opC++].Param.Name, () => m_dimension.Value.KinkOffset1);
        TrySetData(DA, outputs[opC++].Param.Name, () => m_dimension.Value.KinkOffset2);
        TrySetData(DA, outputs[opC++].Param.Name, () => m_dimension.Value.PlainUserText);
        // The three settings outputs are rebuilt from the combined overrides. They show the
        // incoming dimension's style together with any settings supplied on the inputs.
        TrySetData(DA, outputs[opC++].Param.Name, () => GH_AnnotationTextSettings.Attributes.From(overrides));
        TrySetData(DA, outputs[opC++].Param.Name, () => GH_AnnotationUnitsSettings.Attributes.From(overrides));
        TrySetData(DA, outputs[opC++].Param.Name, () => GH_AnnotationToleranceSettings.Attributes.From(overrides));
    }
}
