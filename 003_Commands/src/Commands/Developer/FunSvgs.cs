/*
 * Defines a small Rhino viewport overlay button that shows one of two embedded SVG images and
 * swaps between them on each mouse down. Mouse enter and leave set a hover flag and request a
 * redraw, and the draw override reads that flag to paint a highlight rectangle before the base
 * drawing.
 */
using Rhino.UI;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Holds the SVG markup strings that the button passes to SetSvg.
    /// </summary>
    internal static class FunSvgs
    {
        public static string star = """
            <svg viewBox="0 -0.5 32 32" fill="none" xmlns="http://www.w3.org/2000/svg" stroke="#000000"><g id="SVGRepo_bgCarrier" stroke-width="0"></g><g id="SVGRepo_tracerCarrier" stroke-linecap="round" stroke-linejoin="round" stroke="#CCCCCC" stroke-width="0.512"></g><g id="SVGRepo_iconCarrier"> <path d="M16.0005 0L21.4392 9.27275L32.0005 11.5439L24.8005 19.5459L25.889 30.2222L16.0005 25.895L6.11194 30.2222L7.20049 19.5459L0.000488281 11.5439L10.5618 9.27275L16.0005 0Z" fill="#FFCB45"></path> </g></svg>
            """;

        public static string smile = """
            <?xml version="1.0" encoding="iso-8859-1"?>
            <!-- Uploaded to: SVG Repo, www.svgrepo.com, Generator: SVG Repo Mixer Tools -->
            <svg height="800px" width="800px" version="1.1" id="Layer_1" xmlns="http://www.w3.org/2000/svg" xmlns:xlink="http://www.w3.org/1999/xlink" 
            	 viewBox="0 0 473.931 473.931" xml:space="preserve">
            <circle style="fill:#FFC10E;" cx="236.966" cy="236.966" r="236.966"/>
            <g>
            	<circle style="fill:#333333;" cx="164.937" cy="152.997" r="37.216"/>
            	<circle style="fill:#333333;" cx="305.664" cy="152.997" r="37.216"/>
            	<path style="fill:#333333;" d="M236.951,362.678c-41.358-0.797-78.39-16.995-107.145-46.712c-8.4-8.685-21.616,4.561-13.227,13.227
            		c32.119,33.197,74.218,51.307,120.372,52.194C249.025,381.618,248.999,362.906,236.951,362.678L236.951,362.678z"/>
            	<path style="fill:#333333;" d="M120.301,105.944c19.966-16.759,42.907-27.566,68.388-32.845
            		c11.809-2.447,6.795-20.482-4.977-18.043c-28.722,5.953-54.218,18.836-76.639,37.661
            		C97.821,100.481,111.13,113.648,120.301,105.944L120.301,105.944z"/>
            	<path style="fill:#333333;" d="M291.079,68.152c24.871,7.794,46.42,21.126,64.553,39.835c8.408,8.677,21.624-4.565,13.227-13.227
            		c-20.34-20.988-44.939-35.917-72.803-44.654C284.508,46.491,279.607,64.553,291.079,68.152L291.079,68.152z"/>
            </g>
            </svg>
            """;
    }

    internal class ViewportButton : UserInterfaceObject
    {
        /// <summary>
        /// Tracks which image is current; it starts true to match the constructor's SetSvg call.
        /// </summary>
        bool _star = true;
        /// <summary>
        /// Written only by the enter and leave handlers and read by OnDraw.
        /// </summary>
        bool _mouseOver = false;

        public ViewportButton() : base(new System.Drawing.Point(60, 60), new System.Drawing.Size(48, 48))
        {
            SetSvg(FunSvgs.star);
            Track3dPoint(new Rhino.Geometry.Point3d(5, 5, 0));
            BoundToActiveView = true;
        }

        protected override void OnMouseEnter(MouseState args)
        {
            _mouseOver = true;
            // Requests a redraw so OnDraw runs again and shows or removes the highlight for the
            // new hover state.
            Rhino.RhinoDoc.ActiveDoc.Views.Redraw();
        }

        protected override void OnMouseLeave(MouseState args)
        {
            _mouseOver = false;
            Rhino.RhinoDoc.ActiveDoc.Views.Redraw();
        }

        protected override void OnMouseDown(MouseState args)
        {
            // The flag is flipped before choosing the image, so the first click switches from the
            // star image to the smile image.
            _star = !_star;
            if (_star)
                SetSvg(FunSvgs.star);
            else
                SetSvg(FunSvgs.smile);

            Rhino.RhinoDoc.ActiveDoc.Views.Redraw();
            base.OnMouseDown(args);
        }

        protected override void OnDraw(Rhino.Display.DrawEventArgs args)
        {
            if (_mouseOver)
            {
                // Location and Size are multiplied by the display's DPI scale, e.g. at 1.5 the
                // default location (60,60) with size 48 gives the rectangle 90,90 to 162,162.
                var dpi = args.Display.DpiScale;
                var loc = Location;
                var size = Size;

                var rect = System.Drawing.Rectangle.FromLTRB(
                    (int)(loc.X * dpi),
                    (int)(loc.Y * dpi),
                    (int)((loc.X + size.Width) * dpi),
                    (int)((loc.Y + size.Height) * dpi));

                // The border width is the DPI scale truncated to an int, so a scale of 1.5 gives a
                // 1 pixel black border around a white fill.
                args.Display.Draw2dRectangle(rect, System.Drawing.Color.Black, (int)dpi, System.Drawing.Color.White);
            }
        
            // Called after the rectangle so whatever the base class paints lands on top of the
            // white fill.
            base.OnDraw(args);
        }
    }
}
