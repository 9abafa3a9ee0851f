using Rhino.Geometry;

namespace DimensionComponents
{
    /// <summary>
    /// Layout rules shared by the dimensions: text sizes, gaps, and where text goes on a line or
    /// arc with the dimension line split around it (interior) or extended past it (exterior).
    /// </summary>
    public static class DimensionUtility
    {
        /// <summary>Average glyph width of the annotation font, as a fraction of the text height.</summary>
        private const double GlyphWidth = 0.6;

        /// <summary>Width of a text of the given height: its longest line.</summary>
        public static double TextWidth(string text, double size)
        {
            if (string.IsNullOrEmpty(text)) return 0.0;
            int longest = 0;
            foreach (var line in text.Split('\n'))
                longest = System.Math.Max(longest, line.TrimEnd('\r').Length);
            return longest * GlyphWidth * size;
        }

        /// <summary>Height of a text of the given height: one size per line.</summary>
        public static double TextHeight(string text, double size)
        {
            if (string.IsNullOrEmpty(text)) return 0.0;
            return text.Split('\n').Length * size;
        }

        /// <summary>Space left between text and the lines around it.</summary>
        public static double GapSize(double size)
        {
            return 0.5 * size;
        }

        /// <summary>Room a dimension needs along its line: text, arrows, and a gap each side of the text.</summary>
        public static double TotalWidth(double textWidth, double arrowSize, int arrowCount, double size)
        {
            return textWidth + arrowCount * arrowSize + 2.0 * GapSize(size);
        }

        public static void Flip(ref Point3d A, ref Point3d B)
        {
            var tmp = A;
            A = B;
            B = tmp;
        }

        /// <summary>
        /// Text in the middle of the line. Along the line: textS (end of the first line piece),
        /// textE (text start), tangS (text end), tangE (start of the second line piece).
        /// </summary>
        public static void InteriorText(Line line, double width, double size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE)
        {
            var mid = line.PointAt(0.5);
            var tan = line.UnitTangent;
            textE = mid - tan * (0.5 * width);
            tangS = mid + tan * (0.5 * width);
            textS = textE - tan * GapSize(size);
            tangE = tangS + tan * GapSize(size);
        }

        /// <summary>
        /// Text beyond the end of the line. textS and textE are the line's ends extended to hold
        /// arrows from outside; the text runs from tangS to tangE past textE.
        /// </summary>
        public static void ExteriorText(Line line, double width, double size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE)
        {
            var tan = line.UnitTangent;
            textS = line.From - tan * (2.0 * size);
            textE = line.To + tan * (2.0 * size);
            tangS = textE + tan * GapSize(size);
            tangE = tangS + tan * width;
        }

        /// <summary>
        /// Text across the middle of the arc, along its tangent there. textS and tangE lie on the
        /// arc either side of the text; textE and tangS are the text's ends.
        /// </summary>
        public static void InteriorText(Arc arc, double width, double size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE)
        {
            var t = arc.AngleDomain.Mid;
            var mid = arc.PointAt(t);
            var tan = arc.TangentAt(t);
            textE = mid - tan * (0.5 * width);
            tangS = mid + tan * (0.5 * width);
            double half = arc.Radius > 0.0 ? (0.5 * width + GapSize(size)) / arc.Radius : 0.0;
            textS = arc.PointAt(t - half);
            tangE = arc.PointAt(t + half);
        }

        /// <summary>
        /// Text beyond the end of the arc, along its end tangent. textS and textE extend the arc's
        /// ends along their tangents to hold arrows from outside.
        /// </summary>
        public static void ExteriorText(Arc arc, double width, double size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE)
        {
            var tanS = arc.TangentAt(arc.StartAngle);
            var tanE = arc.TangentAt(arc.EndAngle);
            textS = arc.StartPoint - tanS * (2.0 * size);
            textE = arc.EndPoint + tanE * (2.0 * size);
            tangS = textE + tanE * GapSize(size);
            tangE = tangS + tanE * width;
        }
    }
}
