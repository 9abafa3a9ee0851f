/*
 * Builds 20 rows of extruded text in the document. Each row places the same uppercase-letter,
 * digit and dash string on a world XY plane shifted up in Y. It looks up a bold installed font
 * with the family name "Arial", and builds a dimension style using that font, left and middle text
 * alignment, and a text height of scale. The text entity is turned into extrusions. Each non-null
 * extrusion is added to the document, and null ones are reported by row and index.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using System.Linq;

namespace Commands.Commands
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
    public class TestExtrudeTextEntity : Command 
    {
        public override string EnglishName => "TestExtrudeTextEntity";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            for (int row=0; row<20; ++row)
            {
                int scale = 1;

                // FirstOrDefault yields null when no installed font matches.
                Font font = Font.InstalledFonts()
                    .FirstOrDefault(o => o.EnglishFamilyName == "Arial" && o.Bold);

                var plane = Plane.WorldXY;
                // With scale 1 the rows sit at Y = 0, 2, 4, up to 38 for row 19, leaving a gap of
                // one unit between rows of text height 1.
                plane.OriginY = 2 * row * scale;

                var textEntity = new TextEntity();
                textEntity.PlainText = "ABCDEFGHIJKLMNOPQRSTUVWXYZ-0123456789";
                textEntity.Plane = plane;

                DimensionStyle dimensionStyle = new DimensionStyle
                {
                    Font = font,
                    TextHorizontalAlignment = TextHorizontalAlignment.Left,
                    TextVerticalAlignment = TextVerticalAlignment.Middle,
                    TextHeight = scale,
                };

                Extrusion[] extrusions = textEntity.CreateExtrusions(dimensionStyle, 2.0, 1.0, 0.0);
                for (int i = 0; i < extrusions.Length; i++)
                {
                    Extrusion extrusion = extrusions[i];
                    // A null entry is logged and skipped, so one missing character does not stop
                    // the rest of the row.
                    if (null == extrusion)
                    {
                        RhinoApp.WriteLine("Row {0}, Character {1} is null", row, i);
                        continue;
                    }

                    doc.Objects.AddExtrusion(extrusion);
                }

                // Redrawing inside the loop shows each row as soon as it is added.
                doc.Views.Redraw();
            }

            return Rhino.Commands.Result.Success;
        }
    }
}
