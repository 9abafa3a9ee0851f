/*
 * Holds one inline SVG icon per continuity level, a small viewport button (GButton) that shows and
 * cycles one constraint's continuity, and the FillSrfContinuity enum. Each GButton is anchored
 * once to a 3D point on its constraint: the point itself, or a random spot in the middle of a
 * curve. A left click steps to the next continuity and a right click to the previous one. The
 * constraint is asked whether it accepts the value, the icon and constraint are updated if so, and
 * the choice is stored in the static FillSrfViewModel.NextContinuity. With Shift held, the choice
 * is also passed to SetConstraintsContinuity for brep-edge constraints. Continuity changes on the
 * constraint keep the icon in sync, and every icon or size change redraws the active document's
 * views.
 */
using System;
using System.ComponentModel;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using System.Drawing;

namespace Commands.Commands.FillSrf
{
    /// <summary>
    /// UpdateSvg maps each FillSrfContinuity member to one of these public static strings.
    /// </summary>
    internal static class continuities
    {
        public static string continuity_Internal_svg = """
            <?xml version="1.0" encoding="UTF-8"?>
            <svg enable-background="new 0 0 48 48" version="1.1" viewBox="0 0 48 48" xml:space="preserve" xmlns="http://www.w3.org/2000/svg">
            <style type="text/css">
            	.st0{fill:#343A40;}
            	.st1{fill:#F1F3F5;}
            </style>
            <path class="st0" d="m24 48c6.9 0 10.7-0.4 13.5-1.2 2.8-0.7 4.7-1.7 6.2-3.2s2.5-3.3 3.2-6.2c0.7-2.7 1.1-6.5 1.1-13.4s-0.4-10.7-1.2-13.5c-0.7-2.8-1.7-4.7-3.2-6.2s-3.3-2.5-6.2-3.2c-2.7-0.7-6.5-1.1-13.4-1.1s-10.7 0.4-13.5 1.2c-2.8 0.7-4.7 1.7-6.2 3.1s-2.5 3.3-3.2 6.2c-0.7 2.8-1.1 6.6-1.1 13.5s0.4 10.7 1.2 13.5 1.7 4.7 3.2 6.2 3.3 2.5 6.2 3.2c2.7 0.7 6.5 1.1 13.4 1.1z"/>

            <path class="st1" d="m30.4 36.5h-12.8c-0.3 0-0.5-0.2-0.5-0.5v-2.7c0-0.3 0.2-0.5 0.5-0.5h4.4v-17.6h-4.4c-0.3 0-0.5-0.2-0.5-0.5v-2.7c0-0.3 0.2-0.5 0.5-0.5h12.8c0.3 0 0.5 0.2 0.5 0.5v2.7c0 0.3-0.2 0.5-0.5 0.5h-4.4v17.6h4.4c0.3 0 0.5 0.2 0.5 0.5v2.7c0 0.3-0.2 0.5-0.5 0.5z"/>
            </svg>

            """;

        public static string continuity_G0_svg = """
            <?xml version="1.0" encoding="UTF-8"?>
            <svg enable-background="new 0 0 48 48" version="1.1" viewBox="0 0 48 48" xml:space="preserve" xmlns="http://www.w3.org/2000/svg">
            <style type="text/css">
            	.st0{fill:#343A40;}
            	.st1{fill:#F1F3F5;}

            </style>

            <path class="st0" d="m24 48c6.9 0 10.7-0.4 13.5-1.2 2.8-0.7 4.7-1.7 6.2-3.2s2.5-3.3 3.2-6.2c0.7-2.7 1.1-6.5 1.1-13.4s-0.4-10.7-1.2-13.5c-0.7-2.8-1.7-4.7-3.2-6.2s-3.3-2.5-6.2-3.2c-2.7-0.7-6.5-1.1-13.4-1.1s-10.7 0.4-13.5 1.2c-2.8 0.7-4.7 1.7-6.2 3.1s-2.5 3.3-3.2 6.2c-0.7 2.8-1.1 6.6-1.1 13.5s0.4 10.7 1.2 13.5 1.7 4.7 3.2 6.2 3.3 2.5 6.2 3.2c2.7 0.7 6.5 1.1 13.4 1.1z"/>

            	
            		<path class="st1" d="m13.8 36.8c-2.3 0-4.2-0.7-5.5-2-1.4-1.3-2.1-3.1-2.1-5.4v-10.8c0-2.3 0.7-4.1 2.1-5.4s3.2-2 5.5-2 4.1 0.7 5.5 2 2.1 3.1 2.1 5.4v0.5h-4v-0.5c0-1.2-0.3-2.2-0.9-2.8s-1.5-0.9-2.6-0.9c-1.2 0-2 0.3-2.7 0.9-0.6 0.6-1 1.5-1 2.8v10.9c0 1.2 0.3 2.2 1 2.8 0.6 0.7 1.5 1 2.7 1s2-0.3 2.6-1c0.6-0.6 0.9-1.6 0.9-2.8v-2.8h-4.9v-3.7h8.8v6.5c0 2.3-0.7 4.1-2.1 5.4-1.3 1.3-3.1 1.9-5.4 1.9z"/>
            	
            	
            		<path class="st1" d="m33.4 36.8c-2.3 0-4.2-0.7-5.6-2.1s-2.1-3.2-2.1-5.5v-10.5c0-2.3 0.7-4.1 2.1-5.5s3.3-2.1 5.6-2.1 4.2 0.7 5.6 2.1 2.1 3.2 2.1 5.5v10.5c0 1.5-0.3 2.8-1 4-0.6 1.1-1.6 2-2.7 2.7-1.1 0.6-2.5 0.9-4 0.9zm0-22.1c-1.2 0-2.1 0.4-2.8 1.1-0.7 0.8-1.1 1.7-1.1 2.9v10.5c0 1.2 0.3 2.2 1.1 2.9 0.7 0.7 1.6 1.1 2.8 1.1s2.1-0.4 2.8-1.1c0.7-0.8 1.1-1.7 1.1-2.9v-10.5c0-1.2-0.3-2.2-1.1-2.9-0.7-0.7-1.6-1.1-2.8-1.1z"/>
            	

            </svg>

            """;

        public static string continuity_G1_svg = """
            <?xml version="1.0" encoding="UTF-8"?>
            <svg enable-background="new 0 0 48 48" version="1.1" viewBox="0 0 48 48" xml:space="preserve" xmlns="http://www.w3.org/2000/svg">
            <style type="text/css">
            	.st0{fill:#343A40;}
            	.st1{fill:#F1F3F5;}
            </style>


            <path class="st0" d="m24 48c6.9 0 10.7-0.4 13.5-1.2 2.8-0.7 4.7-1.7 6.2-3.2s2.5-3.3 3.2-6.2c0.7-2.7 1.1-6.5 1.1-13.4s-0.4-10.7-1.2-13.5c-0.7-2.8-1.7-4.7-3.2-6.2s-3.3-2.5-6.2-3.2c-2.7-0.7-6.5-1.1-13.4-1.1s-10.7 0.4-13.5 1.2c-2.8 0.7-4.7 1.7-6.2 3.1s-2.5 3.3-3.2 6.2c-0.7 2.8-1.1 6.6-1.1 13.5s0.4 10.7 1.2 13.5 1.7 4.7 3.2 6.2 3.3 2.5 6.2 3.2c2.7 0.7 6.5 1.1 13.4 1.1z"/>

            	
            		<path class="st1" d="M41.8,36.5H26v-3.7h6.5V15.6L26,20.4v-4.6l5.8-4.3h4.7v21.3h5.3V36.5z"/>
            	
            	
            		<path class="st1" d="m13.8 36.8c-2.3 0-4.2-0.7-5.5-2-1.4-1.3-2.1-3.1-2.1-5.4v-10.8c0-2.3 0.7-4.1 2.1-5.4s3.2-2 5.5-2 4.1 0.7 5.5 2 2.1 3.1 2.1 5.4v0.5h-4v-0.5c0-1.2-0.3-2.2-0.9-2.8s-1.5-0.9-2.6-0.9c-1.2 0-2 0.3-2.7 0.9-0.6 0.6-1 1.5-1 2.8v10.9c0 1.2 0.3 2.2 1 2.8 0.6 0.7 1.5 1 2.7 1s2-0.3 2.6-1c0.6-0.6 0.9-1.6 0.9-2.8v-2.8h-4.9v-3.7h8.8v6.5c0 2.3-0.7 4.1-2.1 5.4-1.3 1.3-3.1 1.9-5.4 1.9z"/>
            	

            </svg>

            """;

        public static string continuity_G2_svg = """
            <?xml version="1.0" encoding="utf-8"?>
            <svg version="1.1" id="Layer_1" xmlns="http://www.w3.org/2000/svg" xmlns:xlink="http://www.w3.org/1999/xlink" x="0px" y="0px"
            	 viewBox="0 0 48 48" style="enable-background:new 0 0 48 48;" xml:space="preserve">
            <style type="text/css">
            	.st0{fill:#343A40;}
            	.st1{fill:#F1F3F5;}
            </style>
            <path class="st0" d="M24,48c6.9,0,10.7-0.4,13.5-1.2c2.8-0.7,4.7-1.7,6.2-3.2s2.5-3.3,3.2-6.2C47.6,34.7,48,30.9,48,24
            	s-0.4-10.7-1.2-13.5c-0.7-2.8-1.7-4.7-3.2-6.2s-3.3-2.5-6.2-3.2C34.7,0.4,30.9,0,24,0S13.3,0.4,10.5,1.2C7.7,1.9,5.8,2.9,4.3,4.3
            	s-2.5,3.3-3.2,6.2C0.4,13.3,0,17.1,0,24s0.4,10.7,1.2,13.5s1.7,4.7,3.2,6.2s3.3,2.5,6.2,3.2C13.3,47.6,17.1,48,24,48z"/>
            <path class="st1" d="M31.1,32.8l5.7-5.9c1.5-1.6,2.6-3.1,3.3-4.4s1-2.6,1-3.8c0-2.3-0.7-4.1-2.1-5.5c-1.4-1.3-3.3-2-5.6-2
            	s-4.2,0.7-5.6,2c-1.4,1.4-2.2,3.2-2.2,5.5v0.5h4v-0.5c0-1.2,0.3-2.2,1-2.9s1.6-1,2.8-1s2.1,0.3,2.7,1c0.7,0.7,1,1.6,1,2.8
            	c0,0.8-0.2,1.7-0.7,2.6s-1.3,2-2.4,3.2l-8.1,8.7v3.4h15.5v-3.7C41.4,32.8,31.1,32.8,31.1,32.8z"/>
            <path class="st1" d="M13.8,36.8c-2.3,0-4.2-0.7-5.5-2c-1.4-1.3-2.1-3.1-2.1-5.4V18.6c0-2.3,0.7-4.1,2.1-5.4s3.2-2,5.5-2
            	s4.1,0.7,5.5,2s2.1,3.1,2.1,5.4v0.5h-4v-0.5c0-1.2-0.3-2.2-0.9-2.8s-1.5-0.9-2.6-0.9c-1.2,0-2,0.3-2.7,0.9c-0.6,0.6-1,1.5-1,2.8
            	v10.9c0,1.2,0.3,2.2,1,2.8c0.6,0.7,1.5,1,2.7,1s2-0.3,2.6-1c0.6-0.6,0.9-1.6,0.9-2.8v-2.8h-3.9V23h7.8v6.5c0,2.3-0.7,4.1-2.1,5.4
            	C17.9,36.2,16.1,36.8,13.8,36.8z"/>
            </svg>



            """;
    }

    /// <summary>
    /// The button follows its ObjRefContinuity item: it listens for Continuity changes to swap the
    /// icon, and its clicks write the new continuity back to the item.
    /// </summary>
    class GButton : UserInterfaceObject, INotifyPropertyChanged
    {
        public FillSrfViewModel ViewModel { get; }
        public ObjRefContinuity Item { get; }

        // Random generator is needed as place for point in curve
        private static Random _random = new Random();

        /// <summary>
        /// When true, OnMouseDown returns at once, so the icon still follows Item but clicks cannot
        /// change the continuity.
        /// </summary>
        internal readonly bool @readonly;

        /// <summary>
        /// Set after the first successful Track3dPoint so later calls keep the same anchor; it
        /// stays false when no location was found, letting a later call try again.
        /// </summary>
        private bool _trackPointSet = false;

        /// <summary>
        /// The 'new' keyword hides any PropertyChanged event on the base type, and the empty
        /// default handler means the event is never null.
        /// </summary>
        public new event PropertyChangedEventHandler PropertyChanged = (a, b) => { };

        /// <summary>
        /// The base gets a default-constructed first argument and a 20 by 20 size, which
        /// OnMouseLeave restores after hover.
        /// </summary>
        public GButton(ObjRefContinuity item, FillSrfViewModel vm, bool @readonly) : base(new(), size: new(20, 20))
        {
            ViewModel = vm ?? throw new ArgumentNullException(nameof(vm));
            Item = item ?? throw new ArgumentNullException(nameof(item));
            Item.PropertyChanged += OnItemPropertyChanged;
            Enabled = true;

            // UpdateSvg also redraws RhinoDoc.ActiveDoc's views, so a document must be active when
            // a button is constructed.
            UpdateSvg(item.Continuity);
            UpdateTrackPoint();
            this.@readonly = @readonly;
        }

        private void OnItemPropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            // Only Continuity changes reach the icon; changes to other properties of Item are
            // ignored.
            if(args.PropertyName.Equals(nameof(Item.Continuity)))
            {
                UpdateSvg(Item.Continuity);
            }
        }

        public void UpdateTrackPoint()
        {
            if (_trackPointSet)
            {
                return;
            }

            Point3d? location = null;
            // Point constraints anchor at the point's location; every other type is read as a
            // curve, and a null ObjRef or a non-curve object leaves location null.
            if (Item.Type == ObjectType.Point)
            {
                location = Item.ObjRef?.Point()?.Location;
            }
            else 
            {
                var curve = Item.ObjRef?.Curve();
                if (curve is not null) 
                {
                    // Get random point between 0.4 - 0.6 of the curve
                    double sampleparam = (_random.NextDouble() / 5.0) + 0.4;
                    // Domain.ParameterAt maps the normalized value into the curve's own domain.
                    // NextDouble returns a value in [0,1), so dividing by 5 and adding 0.4 gives
                    // [0.4,0.6). Example: a sample of 0.5 on a domain of 10 to 30 gives parameter
                    // 20.
                    double dcrvparam = curve.Domain.ParameterAt(sampleparam);
                    location = curve.PointAt(dcrvparam);
                }
            }

            // With no location the button stays untracked, and _trackPointSet remains false.
            if(location.HasValue)
            {
                Track3dPoint(location.Value);
                _trackPointSet = true;
            }
        }

        /// <summary>
        /// A value outside the four enum members leaves the icon unchanged, but the views are still
        /// redrawn.
        /// </summary>
        internal void UpdateSvg(FillSrfContinuity itemContinuity)
        {
            switch (itemContinuity)
            {
                case FillSrfContinuity.Internal:
                    SetSvg(continuities.continuity_Internal_svg);
                    break;

                case FillSrfContinuity.G0:
                    SetSvg(continuities.continuity_G0_svg);
                    break;

                case FillSrfContinuity.G1:
                    SetSvg(continuities.continuity_G1_svg);
                    break;

                case FillSrfContinuity.G2:
                    SetSvg(continuities.continuity_G2_svg);
                    break;
            }

            RhinoDoc.ActiveDoc.Views.Redraw();
        }

        protected override void OnMouseEnter(MouseState args)
        {
            // Hovering grows the button to 22 by 22, and the redraw makes the new size show at
            // once.
            Size = new System.Drawing.Size(22, 22);
            RhinoDoc.ActiveDoc.Views.Redraw();
        }

        protected override void OnMouseLeave(MouseState args)
        {
            Size = new System.Drawing.Size(20, 20);
            RhinoDoc.ActiveDoc.Views.Redraw();
        }
        protected override void OnMouseDown(MouseState args)
        {
            if(@readonly)
            {
                return;
            }

            // The equality checks accept only a lone primary or alternate button; any other button
            // or combination falls through to the base handler.
            if (Mouse.Buttons == MouseButtons.Primary || Mouse.Buttons == MouseButtons.Alternate)
            {
                var shift = (Keyboard.Modifiers & Keys.Shift) != 0;

                // The primary button steps forward through NextContinuity; the alternate button
                // steps back through PrevContinuity.
                var continuity = Mouse.Buttons == MouseButtons.Primary ? 
                    Item.NextContinuity : Item.PrevContinuity;

                // When the item refuses the value, neither the icon nor Item changes. The value is
                // still stored in NextContinuity, and the Shift path still runs.
                var canHave = Item.CanHaveContinuity(continuity);
                if (canHave)
                {
                    UpdateSvg(continuity);
                }

                // This field is static, so the last clicked continuity is shared by every view
                // model instance.
                FillSrfViewModel.NextContinuity = continuity;

                if (shift)
                {
                    ViewModel.SetConstraintsContinuity(ComponentIndexType.BrepEdge, continuity);
                }

                if(canHave)
                {
                    Item.Continuity = continuity;
                }

                // hack mouse move to fix dsiplay
                var mousePosition = Mouse.Position;
                Mouse.Position = new Eto.Drawing.PointF(mousePosition.X + 1f, mousePosition.Y);
                // The second move reads Mouse.Position again, so the cursor returns to its start
                // only if the first move was applied in full.
                Mouse.Position = new Eto.Drawing.PointF(Mouse.Position.X - 1f, Mouse.Position.Y);

                // Returning here keeps the base handler from seeing clicks that have already been
                // acted on.
                return;
            }

            base.OnMouseDown(args);
        }


        protected override void OnDraw(DrawEventArgs args)
        {
            base.OnDraw(args);
        }
    }

    /// <summary>
    /// Internal sits at -1, below G0, so the numeric order runs Internal, G0, G1, G2.
    /// </summary>
    internal enum FillSrfContinuity
    {
        Internal = -1, G0 = 0, G1 = 1, G2 = 2
    }
}
