/*
 * Lets the user pick curves and text, choose a name, shape spacing, gap mode and base point, and
 * then builds a linetype that uses those objects as its shapes. The picks are stored as runtime
 * serial numbers and looked up again only after the option loop ends. When the base point is not
 * the origin, each shape is moved so that the base point lands at the origin. The shape gap comes
 * from the shapes' combined X extent or from two picked points. The result is added as a new
 * linetype, or it replaces the existing linetype with the same name.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using static Rhino.UI.Localization;

namespace Commands.Commands
{
    public class LinetypeWithShapesCommand : Command
    {
        /// <summary>
        /// Default spacing is 10.0. It is held on the command object, so a value set in one run is
        /// the starting value for the next run of the same instance.
        /// </summary>
        double _spacing = 10.0;
        /// <summary>
        /// Starts null and gets a localized default in RunCommand whenever it is blank. Like
        /// _spacing, it keeps its value between runs.
        /// </summary>
        string _name;
        public override string EnglishName => "LinetypeWithShapes";

        /// <summary>
        /// Accepts any curve. Annotations pass only when they are TextEntity, so other annotation
        /// types such as dimensions are rejected. A null geometry is rejected.
        /// </summary>
        static bool CustomGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
        {
            if (geometry is null)
                return false;
            var objectType = geometry.ObjectType;
            return objectType == ObjectType.Curve || (ObjectType.Annotation == objectType && geometry is TextEntity);
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            if (string.IsNullOrWhiteSpace(_name))
                _name = LocalizeString("Shapes", 2133);
            // Serial numbers rather than ObjRefs are kept. Objects that no longer resolve when the
            // linetype is built are skipped.
            var uniqueIds = new List<uint>();

            var basePoint = new Point3d(0, 0, 0);
            // Indexes the Gap list: 0 None, 1 BBox, 2 Manual. It is a local, so every run starts
            // in BBox mode.
            var gapMode = 1;
            var go = new GetObject();
            go.SetCustomGeometryFilter(CustomGeometryFilter);
            go.SetCommandPrompt(LocalizeString("Select curves and text for linetype", 2266));
            // Minimum of one object and no upper limit.
            go.GetMultiple(1, 0);
            if (go.CommandResult() != Result.Success)
                return go.CommandResult();

            var objectCount = go.ObjectCount;
            if (objectCount < 1)
                return Result.Cancel;

            for (int i = 0; i < objectCount; i++)
            {
                var objref = go.Object(i);
                uniqueIds.Add(objref.RuntimeSerialNumber);
            }

            var getOption = new GetOption();
            getOption.AcceptEnterWhenDone(true);
            getOption.SetCommandPrompt(LocalizeString("Options", 2272));
            var nameOptionIndex = getOption.AddOption(LocalizeCommandOptionName("Name", 2414));
            var spacingOptionIndex = getOption.AddOption(LocalizeString("Spacing", 2273));
            // The order of these values has to match the gapMode checks made later: 1 means
            // bounding box and 2 means manual.
            var gapOptionIndex = getOption.AddOptionList(LocalizeCommandOptionName("Gap", 2415), new LocalizeStringPair[] {
                LocalizeCommandOptionValue("None", 2482),
                LocalizeCommandOptionValue("BBox", 2487),
                LocalizeCommandOptionValue("Manual", 2520),
            }, gapMode);
            var basePointOptionIndex = getOption.AddOption(LocalizeCommandOptionName("BasePoint", 2416));
            // Stays Unset until both manual gap points are picked successfully, and it keeps its
            // last picked value across later option choices.
            var manualGap = Line.Unset;

            // Loops until Enter or cancel. A cancel ends the command; on Enter the linetype is
            // built with whatever options were set.
            while (GetResult.Option == getOption.Get())
            {
                var optionIndex = getOption.OptionIndex();
                if (optionIndex == nameOptionIndex)
                {
                    var get_name = new GetString();
                    get_name.SetCommandPrompt(LocalizeString("Linetype name", 2347));
                    get_name.SetDefaultString(_name);
                    var optionIndexList = get_name.AddOption(LocalizeCommandOptionName("List", 2417));
                    // Literal input keeps the whole typed text, spaces included, as the name.
                    var res = get_name.GetLiteralString();
                    if (res == GetResult.Option && get_name.OptionIndex() == optionIndexList)
                    {
                        var name_list = new List<string>();
                        // Only linetypes that already carry shapes are offered in the List dialog.
                        foreach ( var lt in doc.Linetypes)
                        {
                            if (lt.HasShapes)
                                name_list.Add(lt.Name);
                        }
                        if (name_list.Count == 0)
                        {
                            RhinoApp.WriteLine(LocalizeString("No existing linetypes with shapes", 2348));
                        }
                        else
                        {
                            var dlg = new StringListDialog(LocalizeString("Linetypes (with shapes)", 2351), name_list);
                            if (dlg.ShowModal(RhinoEtoApp.MainWindow) == Result.Success)
                            {
                                var result = dlg.SelectedString();
                                // A cancelled dialog or an empty selection leaves the current name
                                // unchanged.
                                if (!string.IsNullOrWhiteSpace(result))
                                {
                                    _name = result;
                                }
                            }
                        }
                    }
                    if (res == GetResult.String)
                    {
                        _name = get_name.StringResult();
                    }
                }

                if (optionIndex == spacingOptionIndex)
                {
                    var result = _spacing;
                    // The current spacing is used as the default. The value is kept only on
                    // success.
                    var getRC = RhinoGet.GetDistance(LocalizeString("Spacing", 2361), _spacing, out result);
                    if (getRC == Result.Success)
                    {
                        _spacing = result;
                    }
                }
                if (optionIndex == gapOptionIndex)
                {
                    // Reads the list entry just chosen. Choosing Manual immediately asks for the
                    // two gap points.
                    gapMode = getOption.Option().CurrentListOptionIndex;
                    if (2 == gapMode)
                    {
                        var getLinetypeLength = new GetPoint();
                        getLinetypeLength.SetCommandPrompt(LocalizeString("First point", 2362));
                        // Points are constrained to a line along the world X axis, so only their X
                        // coordinates matter for the gap length.
                        getLinetypeLength.Constrain(new Point3d(-10,0,0), new Point3d(10,0,0));
                        getLinetypeLength.EnableDrawLineFromPoint(false);
                        getLinetypeLength.Get();
                        if (getLinetypeLength.CommandResult() == Result.Success)
                        {
                            var p0 = getLinetypeLength.Point();
                            // Anchors the rubber-band line at the first point while the second
                            // point is picked.
                            getLinetypeLength.DrawLineFromPoint(p0, false);
                            getLinetypeLength.EnableDrawLineFromPoint(true);
                            getLinetypeLength.SetCommandPrompt(LocalizeString("Second point", 2384));
                            getLinetypeLength.Get();
                            if (getLinetypeLength.CommandResult() == Result.Success)
                            {
                                var p1 = getLinetypeLength.Point();
                                manualGap.From = p0;
                                manualGap.To = p1;
                            }
                        }
                    }

                }
                if (getOption.OptionIndex() == basePointOptionIndex)
                {
                    // The return code is ignored; basePoint holds whatever the point getter wrote
                    // out.
                    _ = RhinoGet.GetPoint(LocalizeString("Set Base Point", 2413), true, out basePoint);
                }
            }

            if (getOption.CommandResult() == Result.Cancel)
                return Result.Cancel;

            // A new linetype is built on every run. Any old definition with this name is replaced
            // below rather than edited.
            var linetype = new Linetype();
            linetype.Name = _name;
            // The ideal dash pattern is going to be different for each shape
            linetype.SetSegments(new[] { 1.0 });
            linetype.ShapeSpacing = _spacing;
            var bboxInterval = Interval.Unset;
            // Translating by minus the base point moves the base point to the origin. The shapes
            // are therefore placed relative to the base point.
            var vector = new Vector3d(basePoint);
            var translateUnderlay = Transform.Translation(-vector);
            for (int i = 0; i < uniqueIds.Count; i++)
            {
                var rhObj = RhinoObject.FromRuntimeSerialNumber(uniqueIds[i]);
                if (rhObj is null)
                    continue;
                var geometry = rhObj.Geometry;
                var curve = geometry as Curve;
                var textEntity = geometry as TextEntity;
                if (curve != null || textEntity != null)
                {
                    if (1 == gapMode)
                    {
                        // The box is shifted the same way as the shape, so the interval is
                        // measured in linetype coordinates.
                        var bbox = geometry.GetBoundingBox(true);
                        if (!vector.IsZero)
                            bbox.Transform(translateUnderlay);
                        // Example: shapes spanning X [0,2] and [5,6] give a union of [0,6] and a
                        // gap of 6. With base point X=1 they span [-1,1] and [4,5], which is still
                        // length 6.
                        bboxInterval = Interval.FromUnion(bboxInterval, new Interval(bbox.Min.X, bbox.Max.X));
                    }
                    if (curve is not null)
                    {
                        // With no offset the document's geometry is passed directly. Otherwise a
                        // duplicate is translated so the selected object itself is not moved.
                        if (vector.IsZero)
                            linetype.AddShape(curve, 0);
                        else
                        {
                            var translated = curve.DuplicateCurve();
                            _ = translated.Transform(translateUnderlay);
                            linetype.AddShape(translated, 0);
                        }
                    }
                    else if (textEntity is not null)
                    {
                        if (vector.IsZero)
                            linetype.AddShape(textEntity, 0);
                        else
                        {
                            // Text is duplicated and moved for the same reason as curves.
                            var translated = textEntity.Duplicate() as TextEntity;
                            _ = translated.Transform( translateUnderlay);
                            linetype.AddShape(translated, 0);
                        }
                    }
                }
            }
            // Gap mode 0 leaves ShapeGap at the Linetype default.
            if (1 == gapMode) linetype.ShapeGap = bboxInterval.Length;
            if (2 == gapMode)
            {
                // Adding basePoint.X to both ends shifts the interval without changing its length.
                // Example: points at X -3 and 4 give a gap of 7.
                bboxInterval.T0 = basePoint.X + manualGap.FromX;
                bboxInterval.T1 = basePoint.X + manualGap.ToX;
                linetype.ShapeGap = bboxInterval.Length;
            }
            // Matching is by name. An existing entry is overwritten in place through Modify with
            // the quiet flag set.
            var lt_index = doc.Linetypes.Find(_name);
            if (lt_index < 0)
                _ = doc.Linetypes.Add(linetype);
            else
                _ = doc.Linetypes.Modify(linetype, lt_index, true);
            doc.Views.Redraw();
            return Result.Success;
        }
    }
}
