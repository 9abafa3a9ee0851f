using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace DimensionComponents
{
    /// <summary>
    /// Base of the drawn dimensions: the lines, arcs and parts (arrows, texts, dots) a dimension is
    /// made of, and the native annotation it bakes as, where it has one.
    /// </summary>
    public abstract class AbstractDimension : IDimension
    {
        protected readonly List<Line> _lines = new List<Line>();
        protected readonly List<Arc> _arcs = new List<Arc>();
        protected readonly List<IDimensionPart> _parts = new List<IDimensionPart>();

        /// <summary>The text format the dimension was made with; its slots take the measured values.</summary>
        public string Format { get; set; }

        /// <summary>The native annotation of this dimension, or null when it bakes as plain geometry.</summary>
        public virtual AnnotationBase RhinoDimension => null;

        public IEnumerable<Line> Lines => _lines;
        public IEnumerable<Arc> Arcs => _arcs;
        public IEnumerable<IDimensionPart> Parts => _parts;

        protected void AddLine(Line line)
        {
            _lines.Add(line);
        }

        /// <summary>Adds the line lengthened by the given amounts at its start and end.</summary>
        protected void AddLine(Line line, double extendStart, double extendEnd)
        {
            line.Extend(extendStart, extendEnd);
            _lines.Add(line);
        }

        protected void AddArc(Arc arc)
        {
            _arcs.Add(arc);
        }

        protected void AddText(RotatingText3D text)
        {
            _parts.Add(text);
        }

        protected void AddPart(IDimensionPart part)
        {
            _parts.Add(part);
        }

        /// <summary>Adds an arrow with its tip at the point and its body along the direction.</summary>
        protected void AddArrow(Point3d point, Vector3d direction, double size, bool hollow)
        {
            _parts.Add(new RotatingArrow(new Line(point, direction), size, hollow));
        }

        public BoundingBox BoundingBox
        {
            get
            {
                var box = BoundingBox.Empty;
                foreach (var line in _lines) box.Union(line.BoundingBox);
                foreach (var arc in _arcs) box.Union(arc.BoundingBox());
                foreach (var part in _parts) box.Union(part.BoundingBox);
                return box;
            }
        }

        public void Remap(Plane fromPlane, Plane toPlane)
        {
            var xform = Transform.PlaneToPlane(fromPlane, toPlane);
            for (int i = 0; i < _lines.Count; i++)
            {
                var line = _lines[i];
                line.Transform(xform);
                _lines[i] = line;
            }
            for (int i = 0; i < _arcs.Count; i++)
            {
                var arc = _arcs[i];
                arc.Transform(xform);
                _arcs[i] = arc;
            }
            foreach (var part in _parts) part.Transform(xform);
            RhinoDimension?.Transform(xform);
        }

        public void Draw(DisplayPipeline display, RhinoViewport viewport, Color color)
        {
            foreach (var line in _lines) display.DrawLine(line, color, 1);
            foreach (var arc in _arcs) display.DrawArc(arc, color, 1);
            foreach (var part in _parts) part.Draw(display, viewport, color);
        }

        /// <summary>
        /// Bakes the lines, arcs and texts; obj_guid is the first object added.
        /// </summary>
        public virtual bool BakeGeometry(RhinoDoc doc, ObjectAttributes att, out Guid obj_guid)
        {
            obj_guid = Guid.Empty;
            if (att == null)
                att = doc.CreateDefaultAttributes();

            var ids = new List<Guid>();
            foreach (var line in _lines) ids.Add(doc.Objects.AddLine(line, att));
            foreach (var arc in _arcs) ids.Add(doc.Objects.AddArc(arc, att));
            foreach (var part in _parts)
            {
                if (part is RotatingText3D text)
                    ids.Add(doc.Objects.AddText(new Text3d(text.Text, text.TextPlane(-Vector3d.ZAxis), text.Size), att));
            }
            ids.RemoveAll(id => id == Guid.Empty);
            if (ids.Count == 0)
                return false;

            obj_guid = ids[0];
            return true;
        }
    }
}
