/*
 * Joins two or more text annotations into a single annotation whose lines follow one another. The
 * texts come either from the current selection, when it holds at least two, or from an interactive
 * pick, which also offers the DeleteInput and SelectAfterCreation options. Only preselected texts
 * are reordered, into view reading order. The run lists of the rest are appended to the first
 * text's runs, each after a new-line separator run. The joined text is added as a duplicate of the
 * first text, and the inputs can then be deleted.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    public class JointTextCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("JoinText");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var selectedText = doc.Objects.GetSelectedObjects(false, false)
                .OfType<TextObject>().ToList();

            var texts = new List<TextObject>();
            // Set only when two or more texts were preselected; picked texts keep the order in
            // which they were picked.
            var sortTexts = false;

            // Both toggles start on Yes; when texts are preselected they are never shown, so both
            // stay on.
            var deleteInput = new OptionToggle(true, Localization.LocalizeCommandOptionValue("No", 3078),
                Localization.LocalizeCommandOptionValue("Yes", 3080));
            var selectAfter = new OptionToggle(true, Localization.LocalizeCommandOptionValue("No", 3196),
                Localization.LocalizeCommandOptionValue("Yes", 3198));
            if (selectedText.Count >= 2)
            {
                texts.AddRange(selectedText);
                sortTexts = true;
            }
            else
            {
                var get = new GetObject();
                // Compares the runtime type name, so only annotation text geometry can be picked.
                get.SetCustomGeometryFilter((RhinoObject o, GeometryBase g, ComponentIndex i) =>
                    g.GetType().Name == "TextEntity");
                get.AcceptNothing(true);
                get.EnableHighlight(true);
                get.EnableClearObjectsOnEntry(false);
                get.EnableUnselectObjectsOnExit(false);
                get.DeselectAllBeforePostSelect = false;
                get.AddOptionToggle(Localization.LocalizeCommandOptionName("DeleteInput", 2300), ref deleteInput);
                get.AddOptionToggle(Localization.LocalizeCommandOptionName("SelectAfterCreation", 2303), ref selectAfter);

                var minCount = 2;
                // A single preselected text is kept and counts as the first one, so only one more
                // pick is required.
                if (selectedText.Count == 1)
                {
                    texts.Add(selectedText[0]);
                    // Turns off preselection so the text that is already selected is not returned
                    // again as a pick.
                    get.EnablePreSelect(false, true);
                    minCount = 1;
                    get.SetCommandPrompt(
                        Localization.LocalizeString("Select at least one more text annotation.", 2120));
                }
                else
                {
                    get.SetCommandPrompt(
                        Localization.LocalizeString("Select at least two text annotations.", 2294));
                }

                while (true)
                {
                    var res = get.GetMultiple(minCount, 0);
                    if (res == GetResult.Option)
                    {
                        // After an option is changed, preselection is turned off again and the
                        // prompt repeats with the same minimum.
                        get.EnablePreSelect(false, true);
                        continue;
                    }

                    if (res == GetResult.Object)
                    {
                        for (var i = 0; i < get.ObjectCount; i++)
                        {
                            var obj = get.Object(i);
                            if (obj == null)
                                return Result.Failure;

                            var textObj = obj.Object() as TextObject;
                            // Skips anything that is not a text object, and skips texts already in
                            // the list, such as the preselected one.
                            if (textObj != null && !texts.Contains(textObj))
                                texts.Add(textObj);
                        }
                    }

                    // Any result other than an option change ends picking, including Enter with
                    // nothing picked, which AcceptNothing allows.
                    break;
                }
            }

            // Fewer than two texts means there is nothing to join, so the command reports a
            // cancel.
            if (texts.Count <= 1)
                return Result.Cancel;

            if (sortTexts)
            {
                // Half the tallest text height is the tolerance for treating two texts as one row.
                // For example, heights 2.5 and 4 give a tolerance of 2. If every height is zero,
                // the model tolerance is used.
                var tol = texts.Select(to =>
                {
                    var textEntity = to.Geometry as TextEntity;
                    return textEntity?.TextHeight ?? 0;
                }).DefaultIfEmpty(0).Max() * 0.5;
                if (tol <= 0.0)
                    tol = doc.ModelAbsoluteTolerance;

                var vp = doc.Views.ActiveView?.ActiveViewport;
                var viewX = vp?.CameraX ?? Vector3d.XAxis;
                var viewY = vp?.CameraY ?? Vector3d.YAxis;

                // Sorts by the projection onto the camera's up vector, higher first. If two rows
                // differ by no more than the tolerance, they are ordered left to right along the
                // camera's X vector. Without an active view, the world X and Y axes are used.
                texts.Sort((a, b) =>
                {
                    var pointA = ((TextEntity)a.Geometry).Plane.Origin;
                    var pointB = ((TextEntity)b.Geometry).Plane.Origin;
                    var rowA = pointA.X * viewY.X + pointA.Y * viewY.Y + pointA.Z * viewY.Z;
                    var rowB = pointB.X * viewY.X + pointB.Y * viewY.Y + pointB.Z * viewY.Z;
                    var diffRow = rowB - rowA;
                    if (Math.Abs(diffRow) > tol)
                        return diffRow > 0.0 ? 1 : -1;

                    var colA = pointA.X * viewX.X + pointA.Y * viewX.Y + pointA.Z * viewX.Z;
                    var colB = pointB.X * viewX.X + pointB.Y * viewX.Y + pointB.Z * viewX.Z;
                    return colA.CompareTo(colB);
                });
            }

            var deleteOriginals = deleteInput.CurrentValue;

            // Base attributes from the primary text (the first one in order)
            var primary = texts[0];
            var primaryEntity = primary.Geometry as TextEntity;
            var defaultFont = primaryEntity.DimensionStyle?.Font;
            var defaultTextHeight = primaryEntity.TextHeight;

            // Leading and trailing runs that are not strings, or are blank strings, are dropped,
            // so the joined text does not pick up empty lines at the joins.
            var runs = TrimTextRuns(primaryEntity.GetTextRuns());
            var primaryCount = runs.Count;

            // Collect runs from the rest
            foreach (var future in texts.Skip(1))
            {
                var futureEntity = future.Geometry as TextEntity;
                var futureRuns = TrimTextRuns(futureEntity.GetTextRuns());
                if (futureRuns == null || futureRuns.Count() <= 0)
                    continue;

                // A new-line run in the primary's font and height separates each appended text.
                // Texts that trim to nothing add no separator.
                var separate = new TextRun(defaultFont, defaultTextHeight, defaultTextHeight / 2,
                    Color.Black, false, false, false, false, String.Empty);
                separate.RunType = TextRunType.NewLine;

                runs.Add(separate);
                runs.AddRange(futureRuns);
            }

            // Added new runs, add the joined text annotation
            if (runs.Count > primaryCount)
            {
                // The duplicate keeps the primary's plane and formatting, and the new object takes
                // the primary's attributes.
                var newEntity = primaryEntity.Duplicate() as TextEntity;
                newEntity.ParentDimensionStyle = primaryEntity.ParentDimensionStyle;
                newEntity.SetTextRuns(runs);

                var id = doc.Objects.AddText(newEntity, primary.Attributes);

                // Optionally select new object
                if (selectAfter.CurrentValue)
                {
                    var newObj = doc.Objects.FindId(id);
                    if (newObj != null)
                        newObj.Select(true);
                }

                // Delete original text annotations
                if (deleteOriginals)
                    foreach (var text in texts)
                        doc.Objects.Delete(text);


                RhinoApp.WriteLine(
                    Localization.LocalizeString(
                        $"Joined {texts.Count} text annotations into one.", 2297));
            }

            // Success is returned even when no runs were added and no object was created.
            return Result.Success;
        }

        /// <summary>
        /// Returns true for any run that is not a string run, and for a string run whose text is
        /// null or whitespace.
        /// </summary>
        bool TextRunIsEmpty(TextRun textRun)
        {
            return textRun.RunType != TextRunType.String ||
                   (textRun.RunType == TextRunType.String && String.IsNullOrWhiteSpace(textRun.Text));
        }

        List<TextRun> TrimTextRuns(IList<TextRun> textRuns)
        {
            // The two Reverse calls let a single SkipWhile trim from both ends, keeping the inner
            // empty runs.
            return textRuns.SkipWhile(TextRunIsEmpty)
                .Reverse()
                .SkipWhile(TextRunIsEmpty)
                .Reverse()
                .ToList();
        }
    }
}
