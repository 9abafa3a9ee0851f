/*
 * Draws a clickable text dot for one EvalDot of a GecSession. Each draw and each click first runs
 * DetermineDotVisibility, which checks the profile's conduit switch, the session filter and the
 * labels flag, then colours the dot by its continuity level. A selected dot shows even when
 * ContinuityClassifier would not list it. Clicks change the session's selection according to the
 * modifier key, then redraw the document's views.
 */
using System;
using Eto.Forms;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;
using Button = Eto.Forms.Button;

namespace Commands.Commands.GlobalEdgeContinuity
{
    internal class UIDot : TextDotUserInterfaceObject
    {
        private Point3d _position;
        public EvalDot ParentEvalDot { get; set; }
        public GecSession Model { get; }

        public void Draw(DrawEventArgs args)
        {
            OnDraw(args);
        }

        // Whether a dot's classification is permitted by the profile's display filters.
        internal bool shouldBeVisible(EvalDot dot)
        {
            // When the profile's conduit is switched off, no dot shows, whatever the session
            // filter says.
            if (!Model.CurrentProfile.ConduitVisible)
            {
                return false;
            }

            return Model.IsVisible(dot);
        }

        // Full visibility test; also sets the dot colours for its continuity level.
        public bool DetermineDotVisibility()
        {
            if (!shouldBeVisible(ParentEvalDot))
            {
                return false;
            }

            var profile = Model.CurrentProfile;
            // When the profile's display flags leave out Labels, the dot is hidden.
            if (!profile.labelsOrGraph.HasFlag(ConduitItems.Labels))
            {
                return false;
            }

            // Colours are set before the selection and list checks, so a selected dot still gets
            // its level colour; any level not named here falls back to AliceBlue.
            switch (ParentEvalDot.Level)
            {
                case ContinuityType.G0:
                    DotBackgroundColor = profile.G0Color.ToSystemDrawing();
                    break;
                case ContinuityType.G1:
                    DotBackgroundColor = profile.G1Color.ToSystemDrawing();
                    break;
                case ContinuityType.G2:
                    DotBackgroundColor = profile.G2Color.ToSystemDrawing();
                    break;
                case ContinuityType.None:
                    DotBackgroundColor = profile.FailColor.ToSystemDrawing();
                    break;
                default:
                    DotBackgroundColor = System.Drawing.Color.AliceBlue;
                    break;
            }

            DotBorderColor = DotBackgroundColor;
            TextColor = System.Drawing.Color.Black;

            if (Model.Selection.Contains(ParentEvalDot.id))
                return true;  // selected dots always show, regardless of filter state

            return ContinuityClassifier.IsListed(ParentEvalDot.Evaluation, ParentEvalDot.Level, profile);
        }

        public Point3d Position { get => _position; set => _position = value; }
        Label ttLabel = new Label();

        public UIDot(GecSession model, Point3d position, String text) : base(position, text)
        {
            Model = model;
            this._position = position;
        }

        protected override void OnDraw(DrawEventArgs args)
        {
            if (!DetermineDotVisibility())
            {
                return;
            }

            // Sizes are read from the profile on every draw, so a changed TextDotHeight shows at
            // the next redraw; hovering adds 2, so a height of 12 becomes 14.
            TextHeight = Model.CurrentProfile.TextDotHeight;
            MouseOverTextHeight = Model.CurrentProfile.TextDotHeight + 2;
            base.OnDraw(args);
        }

        protected override bool IsMouseOver(MouseState mouse)
        {
            // The dot reports no hover while any command is running.
            if (Rhino.Commands.Command.InCommand()) return false;
            return base.IsMouseOver(mouse);
        }

        protected override void OnMouseDown(MouseState args)
        {
            try
            {
                // Right-click is left to the viewport.
                if (Mouse.Buttons == MouseButtons.Alternate)
                    return;
                // A dot that is not drawn takes no clicks.
                if (!DetermineDotVisibility()) return;

                int id = ParentEvalDot.id;
                // Shift adds, Control removes, and a plain click replaces the selection with this
                // dot and zooms to it when a zoom handler is set; if Shift and Control are both
                // held, Shift wins and the dot is added.
                if (Keyboard.Modifiers.HasFlag(Keys.Shift))
                    Model.AddToSelection(id);
                else if (Keyboard.Modifiers.HasFlag(Keys.Control))
                    Model.RemoveFromSelection(id);
                else
                {
                    Model.SetSelection(id);
                    Model.ZoomToSelectedDot?.Invoke(id);
                }

                Model.Doc.Views.Redraw();
            }
            catch (Exception mouseDownException)
            {
                // Exceptions from the click are swallowed; the message is written only when a
                // debugger is attached and the second check also passes.
                if (System.Diagnostics.Debugger.IsAttached && Rhino.RhinoApp.IsLoggedInAsTelteRaUser)
                    Rhino.RhinoApp.WriteLine(mouseDownException.Message);
            }
        }
    }
}
