using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands.Developer
{
    [
        CommandStyle(Style.Hidden)
    ]
    public class SheetList : Command
    {
        //this is a simple sample for creating a page text list that contains the page and model names for all open pages

        public SheetList()
        {
            // The most recently constructed instance wins; Instance stays null until the command
            // object is created.
            _instance = this;
        }

        private static SheetList _instance;
        public static SheetList Instance
        {
            get { return _instance; }
        }


        public override string EnglishName
        {
            get { return "TestSheetList"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // With no page views neither loop runs and the command still redraws and succeeds.
            var pageViews = doc.Views.GetPageViews();
            var entityPairs = new List<KeyValuePair<TextEntity, TextEntity>>();

            foreach (var pageView in pageViews)
            {
                var te1 = new TextEntity();
                // The text holds a field keyed to the page's viewport id, so the label tracks the
                // page name instead of a fixed string.
                te1.RichText = string.Format("%<PageName(\"{0}\")>%", pageView.ActiveViewportID);

                var te2 = new TextEntity();
                te2.RichText = string.Format("%<PageContents(\"{0}\")>%", pageView.ActiveViewportID);

                var kv = new KeyValuePair<TextEntity, TextEntity>(te1, te2);
                entityPairs.Add(kv);
            }

            //offset y variable
            var offset = 0.0;
            foreach (var c in entityPairs)
            {
                //add the page text, create objref and get bounding box
                var id1 = doc.Objects.AddText(c.Key);
                // The object reference gives the geometry as added, so the bounding box is
                // measured before any translation.
                var obj1 = new ObjRef(doc, id1);
                var bbox1 = obj1.Geometry().GetBoundingBox(Plane.WorldXY);

                //offset bbox by 1 unit for some breathing room
                bbox1.Inflate(1.0);

                //get diagonals to get distance for y move
                var diag1pt = bbox1.Corner(true, false, true);
                // The distance from Min to the max-x, min-y corner spans the box's full width, not
                // its height, so each row steps down by that diagonal amount.
                var diagOppPt = bbox1.Min;
                var yDist = diag1pt.DistanceTo(diagOppPt);

                //origin to offset point is the translation vect
                var t1 = new Line(Point3d.Origin, new Point3d(0, offset * -1, 0));

                //move to page - direction is the offset vect
                doc.Objects.Transform(id1, Transform.Translation(t1.Direction), true);

                // Top-right corner of the page-name box, shifted by the same move, so it sits at
                // the moved position.
                var p = new Point3d(bbox1.Corner(false, true, true)) + t1.Direction;

                //add the contents, create objref and get bounding box
                var id2 = doc.Objects.AddText(c.Value);
                //move the model content the same way as the page text
                doc.Objects.Transform(id2, Transform.Translation(t1.Direction), true);

                var obj2 = new ObjRef(doc, id2);
                var bbox2 = obj2.Geometry().GetBoundingBox(Plane.WorldXY);

                //bit of breathing room
                bbox2.Inflate(1.0);

                //get the top left corner of the contents' bounding box
                var p2 = new Point3d(bbox2.Corner(true, true, true));

                //get the vector from the top right of the page text's bbox to the tom left of the contents' bbox
                var vect = p - p2;

                //translate content by the vector
                doc.Objects.Transform(id2, Transform.Translation(vect), true);

                //increase the offset by the y delta of the page text
                offset = offset + yDist;
            }

            doc.Views.Redraw();
            return Result.Success;
        }
    }
}
