/*
 * Shows a gumball on each curve the owning component evaluated while the component is selected,
 * and lets the user drag one along its curve to change the component's Parameter. ShowAllGumballs
 * builds a gumball, a display conduit and a curve entry for each collected curve, then turns on
 * one shared mouse handler. HideAllGumballs disposes all of them and turns the handler off. During
 * a drag the handler projects the mouse onto the picked curve, writes the new arc-length fraction
 * into Owner.Parameter and re-solves, with KeepGumballs set so that re-solve does not rebuild the
 * gumballs being dragged.
 */
namespace CurveComponents
{
    using Grasshopper;
    using Grasshopper.Kernel;
    using Rhino.Display;
    using Rhino.DocObjects;
    using Rhino.Geometry;
    using Rhino.Input.Custom;
    using Rhino.UI;
    using Rhino.UI.Gumball;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Windows.Forms;
    using Control = System.Windows.Forms.Control;
    using Point = System.Drawing.Point;

    internal class Attributes_CurvePointAt_Gumball : Attributes_CurvePointAt, IGH_GumballAwareAttributes
    {
        /// <summary>
        /// While true, ShowAllGumballs and HideAllGumballs return at once; it is true only around
        /// the ExpireSolution call in OnMouseMove, so the component's hide-then-show during
        /// collection leaves the dragged gumball and its conduit intact.
        /// </summary>
        private bool KeepGumballs;
        private MouseHandler m_handler;
        /// <summary>
        /// These three lists are filled together in ShowAllGumballs, so one index names the same
        /// curve, gumball and conduit; the mouse handler relies on this.
        /// </summary>
        private readonly List<Curve> m_curves = new List<Curve>();
        private readonly List<GumballObject> m_gumballs = new List<GumballObject>();
        private readonly List<GumballDisplayConduit> m_conduits = new List<GumballDisplayConduit>();

        public Attributes_CurvePointAt_Gumball(Component_CurvePointAt owner)
          : base(owner)
        {
            // The handler removes itself from this global event once the owner is no longer in a
            // document.
            CentralSettings.PreviewGumballsChanged += PreviewGumballsChanged_Handler;
        }

        public override bool Selected
        {
            get { return base.Selected; }
            set
            {
                // An unchanged value returns early, so gumballs are not torn down and rebuilt for
                // no reason.
                if ( value == base.Selected ) { return; }

                base.Selected = value;
                if ( value ) { ShowAllGumballs(); }
                else { HideAllGumballs(); }
            }
        }

        private void PreviewGumballsChanged_Handler()
        {
            // A null document means the owner was removed, so this instance stops listening to the
            // global setting.
            if ( base.Owner?.OnPingDocument() == null )
            {
                CentralSettings.PreviewGumballsChanged -= PreviewGumballsChanged_Handler; // Unsubscribe
            }
            else
            {
                if ( CentralSettings.PreviewGumballs )
                {
                    // Turning previews on only shows gumballs for a selected component; turning
                    // them off hides them whatever the selection.
                    if ( base.Selected )
                    {
                        ShowAllGumballs();
                    }
                }
                else
                {
                    HideAllGumballs(); // Always hide.
                }
            }
        }

        public void HideAllGumballs()
        {
            if ( KeepGumballs ) { return; }

            foreach ( GumballDisplayConduit conduit in m_conduits )
            {
                // The conduit is disabled before disposal so it stops drawing in the viewport.
                conduit.Enabled = false;
                conduit.Dispose();
            }

            foreach ( GumballObject gumball in m_gumballs )
            {
                gumball.Dispose();
            }

            m_conduits.Clear();
            m_gumballs.Clear();
            m_curves.Clear();
            if ( m_handler != null )
            {
                // Disabling the callback stops it from intercepting mouse events once no gumballs
                // remain.
                m_handler.Enabled = false;
                m_handler = null;
            }
        }

        public void ShowAllGumballs()
        {
            if ( KeepGumballs ) { return; }

            // Clearing first means repeated calls never stack duplicate conduits or handlers.
            HideAllGumballs();

            if ( !CentralSettings.PreviewGumballs ) { return; }
            if ( !Selected ) { return; }
            if ( Owner.Hidden ) { return; }
            if ( Owner.Locked ) { return; }

            Component_CurvePointAt component = Owner;
            if ( component == null ) { return; }

            if ( component._curves.Count == 0 ) { return; }

            // Every rotate, scale, translate and relocate handle and the menu are off, so the drag
            // comes from the mouse handler below and not from gumball transforms.
            GumballAppearanceSettings appearance = new GumballAppearanceSettings
            {
                MenuEnabled = false,

                RotateXEnabled = false,
                RotateYEnabled = false,
                RotateZEnabled = false,

                ScaleXEnabled = false,
                ScaleYEnabled = false,
                ScaleZEnabled = false,

                TranslateXEnabled = false,
                TranslateYEnabled = false,
                TranslateZEnabled = false,

                TranslateXYEnabled = false,
                TranslateYZEnabled = false,
                TranslateZXEnabled = false,

                RelocateEnabled = false,

                Radius = 50
            };

            // OfType skips null entries in the component's curve list.
            foreach ( Curve curve in component._curves.OfType<Curve>() )
            {
                // Converts the 0 to 1 arc-length fraction into a curve parameter; with Parameter
                // 0.5 the gumball sits at half the curve's length, oriented by the curve frame
                // there.
                curve.NormalizedLengthParameter(Owner.Parameter, out double t);
                curve.FrameAt(t, out Plane f);

                GumballObject gumball = new GumballObject();
                gumball.SetFromPlane(f);

                GumballDisplayConduit conduit = new GumballDisplayConduit(ActiveSpace.ModelSpace);
                conduit.SetBaseGumball(gumball, appearance);
                conduit.Enabled = true;

                m_gumballs.Add(gumball);
                m_conduits.Add(conduit);
                m_curves.Add(curve);
            }

            // One handler serves all gumballs and finds the picked one by index.
            m_handler = new MouseHandler(this)
            {
                Enabled = true
            };
        }

        public int GumballCount => m_gumballs.Count;

        public void ShowGumballs(bool show)
        {
            if ( show ) { ShowAllGumballs(); }
            else { HideAllGumballs(); }

            // Expiring the preview redraws the viewport to match the new gumball state.
            Owner.OnPreviewExpired(false);
        }

        private class MouseHandler : MouseCallback
        {
            private readonly Attributes_CurvePointAt_Gumball attributes;
            /// <summary>
            /// Index of the conduit picked on mouse-down, or -1 when no drag is active.
            /// </summary>
            private int index = -1;
            /// <summary>
            /// Set on each pick, so the first drag move records exactly one undo event per drag.
            /// </summary>
            private bool undo;

            public MouseHandler(Attributes_CurvePointAt_Gumball owner)
            {
                attributes = owner;
                index = -1;
            }

            private Curve Curve
            {
                get
                {
                    if ( attributes == null ) { return null; }
                    // Range-checked because HideAllGumballs can empty the lists between mouse
                    // events.
                    if ( index < 0 || index >= attributes.m_curves.Count ) { return null; }
                    return attributes.m_curves[index];
                }
            }

            /// <inheritdoc />
            protected override void OnMouseDown(MouseCallbackEventArgs e)
            {
                index = -1;
                if ( attributes.m_conduits.Count == 0 ) { return; }
                if ( e.MouseButton != MouseButton.Left ) { return; }

                PickContext context = CreatePickContext(e.View.ActiveViewport, e.ViewportPoint);

                foreach ( GumballDisplayConduit conduit in attributes.m_conduits )
                {
                    // The first conduit hit wins; cancelling the event keeps Rhino from also
                    // handling the click.
                    if ( !conduit.PickGumball(context, null) ) { continue; }

                    index = attributes.m_conduits.IndexOf(conduit);
                    undo = true;
                    e.Cancel = true;
                    return;
                }

                // A click that misses every gumball goes on to normal Rhino handling.
                base.OnMouseDown(e);
            }

            /// <inheritdoc />
            protected override void OnMouseMove(MouseCallbackEventArgs e)
            {
                if ( attributes.m_conduits.Count == 0 ) { return; }
                // The live button state is read because a move carries no button of its own.
                if ( Control.MouseButtons != MouseButtons.Left ) { return; }

                Curve curve = Curve;
                if ( curve == null ) { return; }

                if ( undo )
                {
                    // Recorded before Parameter changes, so undo returns to the value from before
                    // the drag.
                    attributes.Owner.RecordUndoEvent("Gumball drag");
                    undo = false;
                }

                GumballDisplayConduit conduit = attributes.m_conduits[index];
                if ( conduit.PickResult.Mode == GumballMode.None ) { return; }

                conduit.CheckShiftAndControlKeys();

                // A ray through the mouse position is intersected with the curve by closest
                // points, then the hit is turned back into a curve parameter t whose frame origin
                // places the gumball.
                if ( !e.View.ActiveViewport.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, out Line line) ) { return; }
                if ( !curve.ClosestPoints(new LineCurve(line), out Point3d curvePoint, out Point3d _) ) { return; }
                if ( !curve.ClosestPoint(curvePoint, out double t) ) { return; }
                curve.FrameAt(t, out Plane frame);

                if ( !conduit.UpdateGumball(frame.Origin, line) ) { return; }

                e.View.Document.Views.Redraw();

                Interval domain = curve.Domain;
                double length = curve.GetLength(domain);
                // Fraction of arc length from the domain start to t; for a curve 10 long with 2.5
                // before t, Parameter becomes 0.25. A zero-length curve gets domain.T0 instead of
                // dividing by zero.
                attributes.Owner.Parameter = length == 0 ? domain.T0 : curve.GetLength(new Interval(domain.T0, t)) / length;

                attributes.KeepGumballs = true;
                attributes.Owner.ExpireSolution(true);
                attributes.KeepGumballs = false;

                e.Cancel = true;
                    
            }

            /// <inheritdoc />
            protected override void OnMouseUp(MouseCallbackEventArgs e)
            {
                if ( index < 0 ) { return; }
                if ( e.MouseButton != MouseButton.Left ) { return; }
                if ( attributes != null )
                {
                    // Rebuilding from the re-solved curves puts each gumball at the new Parameter
                    // once the drag ends.
                    attributes.HideAllGumballs();
                    if ( attributes.Selected ) { attributes.ShowAllGumballs(); }
                    e.View.Document.Views.Redraw();
                }

                index = -1; e.Cancel = true;
                
            } 
                
            /// <summary>
            /// Builds a point-pick context at the window point from the viewport's pick transform
            /// and frustum line; clipping planes are updated after both are set.
            /// </summary>
            private PickContext CreatePickContext(RhinoViewport view, Point windowPoint)
            { 
                            PickContext context = new PickContext
                {
                    View = view.ParentView,
                    PickStyle = PickStyle.PointPick,
                }; 

                Transform xform = view.GetPickTransform(windowPoint);
                context.SetPickTransform(xform);

                view.GetFrustumLine(windowPoint.X, windowPoint.Y, out Line pickLine);
                context.PickLine = pickLine;
                context.UpdateClippingPlanes();

                return context;
            } 
        }
    }
}
