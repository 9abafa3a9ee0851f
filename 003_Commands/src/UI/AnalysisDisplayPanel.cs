/*
 * Two pieces of Rhino UI support live here. PositionTextGetpoint is an interactive point pick that
 * previews a text entity at the cursor and returns the plane where it was placed. If the markup
 * text tool is active, the pick is held to the markup plane. AnalysisDisplayPanel is an abstract
 * Eto panel base that turns a visual analysis mode on or off for objects, follows theme colour
 * changes and command ends, and hands Add/Remove object picking to native code. Static state
 * allows only one panel's object pick to run at a time and queues an opposite request from that
 * panel.
 */
using System;
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels;

namespace Commands.UI
{
    internal class PositionTextGetpoint : GetPoint
    {
        /// <summary>
        /// Stays Plane.Unset unless the constructor's markup query fills it; OnMouseMove compares
        /// against Unset to choose between the markup plane and the construction plane.
        /// </summary>
        private Plane markupPlane = Plane.Unset;
        private Transform m_text_xform;
        /// <summary>
        /// Computed once from the dimension scale and style; each mouse move combines it with the
        /// new placement instead of rebuilding it.
        /// </summary>
        private readonly Transform m_base_text_xform;

        private readonly Rhino.Geometry.TextEntity m_text;
        private readonly DimensionStyle m_dimension_style;
        private readonly double m_dimension_scale;
        /// <summary>
        /// Plane under the cursor, kept so OnDynamicDraw can build an in-view transform for the
        /// current viewport.
        /// </summary>
        private Plane m_target_plane;

        public PositionTextGetpoint(RhinoDoc doc, Plane plane, Rhino.Geometry.TextEntity text, DimensionStyle dimensionStyle)
           : base()
        {
            m_text = text;
            m_dimension_style = dimensionStyle;

            var new_plane = new Plane(plane);


            // View() can be null before Get runs, so the document's active view is used instead;
            // if both are missing a null viewport is passed on.
            var active_viewport = (View() ?? doc.Views.ActiveView)?.ActiveViewport;
            m_dimension_scale = Rhino.Geometry.AnnotationBase.GetDimensionScale(doc, dimensionStyle, active_viewport);
            m_base_text_xform = m_text.GetTextTransform(m_dimension_scale, m_dimension_style);

            // Gives the preview a valid transform from the text's own plane to a copy of the
            // supplied plane before the first mouse move replaces it.
            m_text_xform = Transform.PlaneToPlane(m_text.Plane, new_plane);

            m_target_plane = new_plane;

            try
            {
                // The wrapper receives the name of the active markup tool from native code.
                using (var active_command = new Rhino.Runtime.InteropWrappers.StringWrapper())
                {
                    IntPtr pActiveCommand = active_command.NonConstPointer; 
                    UnsafeNativeMethods.ON_Markup_Active_Tool(doc.RuntimeSerialNumber, pActiveCommand);
                    if (active_command.ToString() == "MarkupText")
                    {                       
                       // Passed by ref so native code can write the markup view's plane into
                       // markupPlane.
                       UnsafeNativeMethods.Markup_Active_View(doc.RuntimeSerialNumber, ref markupPlane);

                        if (markupPlane != null)
                        {
                            // Holds every picked point to the markup plane while MarkupText is the
                            // active tool.
                            Constrain(markupPlane, false);

                            Transform toXY = Transform.PlaneToPlane(m_text.Plane, markupPlane);
                        }
                    }
                }                
            }
            catch (Exception)
            {
            }


        }


        protected override void OnMouseMove(GetPointMouseEventArgs e)
        {
            
            base.OnMouseMove(e);

            Plane textPlane;

            // The viewport's construction plane moved to the picked point, so the text keeps the
            // cplane's axis directions.
            var cursorPlane = new Plane(e.Viewport.ConstructionPlane());
            cursorPlane.Origin = e.Point;

            textPlane = cursorPlane;

            Transform toXY;

            if (markupPlane != Plane.Unset)
            {
                // For example, a pick at (5,2,0) with a markup plane set gives a plane at (5,2,0)
                // with the markup plane's axes.
                var newPlane = new Plane(markupPlane);
                newPlane.Origin = e.Point;

                toXY = Transform.PlaneToPlane(Plane.WorldXY, newPlane);

                m_target_plane = newPlane;
                
            }
            else
            {
                toXY = Transform.PlaneToPlane(Plane.WorldXY, textPlane);
                m_target_plane = textPlane;
            }

            // The base text transform is applied first and the XY-to-target mapping second, so
            // text laid out on world XY lands on the target plane.
            m_text_xform = Transform.Multiply(toXY, m_base_text_xform);
        }

        protected override void OnDynamicDraw(GetPointDrawEventArgs e)
        {
            base.OnDynamicDraw(e);

            // In-view text must face each viewport, so its transform is built per viewport from a
            // temporary plane; the shared text's plane is restored afterwards so drawing leaves it
            // unchanged.
            if (m_dimension_style.TextOrientation == TextOrientation.InView && e.Display.Viewport != null)
            {
                var origin_plane = m_text.Plane;

                m_text.Plane = m_target_plane;
                using (var vi = new ViewportInfo(e.Display.Viewport))
                {
                    var transform = m_text.GetTextTransform(vi, m_dimension_scale, m_dimension_style);
                    e.Display.DrawText(m_text, ApplicationSettings.AppearanceSettings.FeedbackColor, transform);
                }
                m_text.Plane = origin_plane;
            }
            else
            {
                e.Display.DrawText(m_text, ApplicationSettings.AppearanceSettings.FeedbackColor, m_text_xform);
            }
        }

        public Result GetTextPosition(out Plane plane)
        {
            // If the pick fails or is cancelled, the caller gets world XY back unchanged.
            plane = new Plane(Plane.WorldXY);
            Get();
            var rc = CommandResult();
            if (rc == Rhino.Commands.Result.Success)
            {
                // Apply any rotation to the transformation and then update the plane accordingly
                var rot = Transform.Rotation(-m_text.TextRotationRadians, plane.ZAxis, Rhino.Geometry.Point3d.Origin);
                // The rotation is applied before placement and undoes the text's own rotation;
                // text rotated 30° is turned by -30° about the Z axis at the origin.
                m_text_xform *= rot;
                plane.Transform(m_text_xform);
            }
            return rc;
        }
    }

    public abstract class AnalysisDisplayPanel : Panel, IPanel
    {
        /// <summary>
        /// Shared by all panels; non-null only while one panel's native Add/Remove pick is running,
        /// so at most one such pick runs at a time.
        /// </summary>
        private static AnalysisDisplayPanel s_activeGetPanel;
        /// <summary>
        /// Each concrete subclass type is recorded once, the first time an instance is built.
        /// </summary>
        private static readonly List<Type> _panelTypes = new List<Type>();

        private bool _currentAddObject;
        /// <summary>
        /// An opposite Add/Remove request made while this panel's pick is running; the loop in
        /// OnAddRemoveObjects picks it up afterwards.
        /// </summary>
        private bool? _pendingAddObject;

        protected AnalysisDisplayPanel(Guid analysisModeId)
        {
            AnalysisModeId = analysisModeId;
            Padding = Padding.Empty;
            var type = GetType();
            if (!_panelTypes.Contains(type))
            {
                _panelTypes.Add(type);
            }
        }

        protected static Control CreateToolbarContent(Control toolbar, Control body)
        {
            var tablePanel = new TableLayout();
            tablePanel.Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Default);
            tablePanel.Rows.Add(toolbar);
            // The toolbar sits above a borderless scrollable body that takes all remaining height.
            tablePanel.Rows.Add(new TableRow(new Scrollable { Border = BorderType.None, Content = body }) { ScaleHeight = true });
            return tablePanel;
        }

        public Guid AnalysisModeId { get; }

        public static void RegisterPanel(Func<RhinoDoc, object> newPanelObject, Type type)
        {
            if (null == newPanelObject)
            {
                throw new ArgumentNullException(nameof(newPanelObject));
            }

            // Factories are keyed by the panel type's GUID; a null factory throws before
            // registering.
            AnalysisDisplayPanels.Register(type.GUID, newPanelObject);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // The theme handler is only attached at load complete, so the current background is
            // applied once here.
            OnColorThemeChanged(this, EventArgs.Empty);
        }

        protected override void OnLoadComplete(EventArgs e)
        {
            base.OnLoadComplete(e);
            SetColorChangedHook(true);
        }

        protected override void OnUnLoad(EventArgs e)
        {
            base.OnUnLoad(e);
            SetColorChangedHook(false);
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            // Both handlers are on static events, which would otherwise keep a disposed panel
            // referenced.
            SetColorChangedHook(false);
            SetEndCommandHook(false);
        }

        public void SetColorChangedHook(bool @set)
        {
            // Removing first keeps at most one subscription even when called with true repeatedly.
            ThemeSettings.ThemeChanged -= OnColorThemeChanged;
            if (@set)
            {
                ThemeSettings.ThemeChanged += OnColorThemeChanged;
            }
        }

        protected virtual void OnColorThemeChanged(object sender, EventArgs e)
        {
            // The static event can fire after disposal, so disposed panels are skipped, and the
            // colour is assigned only when it differs.
            if (!IsDisposed && BackgroundColor != TabPanelColors.BackgroundColor)
            {
                BackgroundColor = TabPanelColors.BackgroundColor;
            }
        }

        public virtual void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
        {
            // Ends this panel's running object pick, if any, and stops command tracking while the
            // panel is not visible.
            CancelActiveObjectGet();
            SetEndCommandHook(false);
        }

        public virtual void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
        {
            CancelActiveObjectGet();
            SetEndCommandHook(false);
        }

        public virtual void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
        {
            SetEndCommandHook(true);
        }

        /// <summary>
        /// Hook for subclasses, empty by default; it runs after every command ends and after each
        /// Add/Remove session.
        /// </summary>
        protected virtual void SyncDisplayToggle() {}

        private void SetEndCommandHook(bool @set)
        {
            Rhino.Commands.Command.EndCommand -= OnEndCommand;
            if (@set)
            {
                Rhino.Commands.Command.EndCommand += OnEndCommand;
            }
        }

        private void OnEndCommand(object sender, CommandEventArgs e)
        {
            if (!IsDisposed)
            {
                SyncDisplayToggle();
            }
        }

        protected static bool EnableVisualAnalysisMode(RhinoObject obj, VisualAnalysisMode mode, bool enable)
        {
            // Returns true only when the object's state actually changes; null objects,
            // unsupported modes and objects already in the requested state give false.
            if (obj == null || !mode.ObjectSupportsAnalysisMode(obj))
            {
                return false;
            }

            if (enable == obj.InVisualAnalysisMode(mode))
            {
                return false;
            }

            // RH-65244 If we are turning on Edge Line Analysis mode, select the object. 
            if (mode.Id == VisualAnalysisMode.RhinoEdgeAnalysisModeId)
            {
                // Edge analysis also selects the object before the mode is enabled.
                obj.Select(true);
            }

            return obj.EnableVisualAnalysisMode(mode, enable);
        }

        public bool EnableAnalysisMode(IEnumerable<ObjRef> objects, bool enable)
        {
            return EnableAnalysisMode(objects, AnalysisModeId, enable);
        }

        public static bool EnableAnalysisMode(IEnumerable<ObjRef> objects, Guid analysisModeId, bool enable)
        {
            // The document comes from the first object that has one; redraws stay off during the
            // loop and one redraw runs only if some object changed.
            bool rc = false;
            var mode = VisualAnalysisMode.Find(analysisModeId);

            RhinoDoc doc = null;

            foreach (var objectReference in objects)
            {
                var obj = objectReference?.Object();
                if (doc == null)
                {
                    doc = obj?.Document;
                    if (doc != null)
                    {
                        // stop redraws for document while we enable/disable
                        doc.Views.RedrawEnabled = false;
                    }
                }

                // With |=, one change counts even if later objects fail, and every object is still
                // processed.
                rc |= EnableVisualAnalysisMode(obj, mode, enable);
            }

            if (doc != null)
            {
                doc.Views.RedrawEnabled = true;
            }

            if (doc == null || !rc)
            {
                return false;
            }

            if (rc)
            {
                doc.Views.Redraw();
            }

            return rc;
        }

        public static void DisableAnalysisMode(Guid analysisModeId)
        {
            // Clears the mode from every object in every open document, redraws only the documents
            // that changed, then disables the mode's UI; mode?. covers Find returning null.
            var mode = VisualAnalysisMode.Find(analysisModeId);
            foreach (var doc in RhinoDoc.OpenDocuments())
            {
                doc.Views.RedrawEnabled = false;

                bool activeDoc = false;
                foreach (var curObj in doc.Objects)
                {
                    activeDoc |= EnableVisualAnalysisMode(curObj, mode, false);
                }

                doc.Views.RedrawEnabled = true;

                if (activeDoc)
                {
                    doc.Views.Redraw();
                }
            }

            mode?.EnableUserInterface(false);
        }

        protected void DisableAnalysisMode()
        {
            DisableAnalysisMode(AnalysisModeId);
        }

        public static void RedrawAllDocuments()
        {
            foreach (var doc in RhinoDoc.OpenDocuments())
            {
                doc.Views.Redraw();
            }
        }

        protected bool OnAddRemoveObjects(bool addObject)
        {
            // During a running pick, a call from another panel or in the same direction does
            // nothing. The owner asking for the opposite direction queues it and runs "!" to end
            // the current pick, which returns control to the loop below.
            if (s_activeGetPanel != null)
            {
                if (!ReferenceEquals(s_activeGetPanel, this) || addObject == _currentAddObject)
                {
                    return false;
                }
                _pendingAddObject = addObject;
                RhinoApp.RunScript("!", false);
                return false;
            }

            bool rc = false;
            // Example: Add is clicked and the add pick runs; Remove is clicked, so
            // _pendingAddObject becomes false and the pick ends; the next iteration runs the
            // remove pick, and the loop stops once no request is pending.
            for (bool? requestedAddObject = addObject; requestedAddObject.HasValue; requestedAddObject = _pendingAddObject)
            {
                _currentAddObject = requestedAddObject.Value;
                _pendingAddObject = null;
                // Set before the native call so clicks made during the pick see it; finally clears
                // it even if the native call throws.
                s_activeGetPanel = this;
                try
                {
                    rc = (_currentAddObject
                        ? UnsafeNativeMethods.RHC_RhAnalysisModeOnAddObjectsButton(AnalysisModeId)
                        : UnsafeNativeMethods.RHC_RhAnalysisModeOnRemoveObjectsButton(AnalysisModeId)) != 0;
                }
                finally
                {
                    s_activeGetPanel = null;
                }
            }
            SyncDisplayToggle();
            // rc reflects only the last native Add/Remove call.
            return rc;
        }

        private void CancelActiveObjectGet()
        {
            if (!ReferenceEquals(s_activeGetPanel, this))
            {
                return;
            }

            // Clearing the pending request stops the loop from starting another pick after "!"
            // ends the current one.
            _pendingAddObject = null;
            s_activeGetPanel = null;
            RhinoApp.RunScript("!", false);
        }
    }
}
