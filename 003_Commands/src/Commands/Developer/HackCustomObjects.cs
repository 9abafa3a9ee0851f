/*
 * Defines two Rhino custom object types, a curve wrapping a LineCurve and a point wrapping a
 * Point, each giving its own type label.
 */
using Rhino;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;

namespace Commands.Commands.Developer
{
    public class HackLineObject : CustomCurveObject
    {
        public HackLineObject() : base() { }
        public HackLineObject(LineCurve crv) : base(crv) { }
        /// <summary>
        /// Returns "hack line" when plural is false and "hack lines" otherwise.
        /// </summary>
        public override string ShortDescription(bool plural)
        {
            if (!plural)
                return "hack line";
            return "hack lines";
        }
    }

    public class HackPointObject : CustomPointObject
    {
        public HackPointObject() : base() { }
        public HackPointObject(Point point) : base(point) { }
        /// <summary>
        /// Same singular and plural pattern as the line object.
        /// </summary>
        public override string ShortDescription(bool plural)
        {
            if (!plural)
                return "hack point";
            return "hack points";
        }
    }

}
