/*
 * Keeps a single view model for the soft transform panel in two-way sync with
 * SoftTransformSettings. Each property setter writes to the settings only when the value actually
 * changes, and an application-settings change re-reads every value. On each idle pass it checks
 * the active document's selection. It then raises notifications for UsesSurfaceCounts and
 * UsesRadius only when its cached selection flags differ from the last pass.
 */
using Eto.Drawing;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.DocObjects;
using Rhino.UI;
using System;

namespace Commands.UI
{
    class SoftTransformPanelViewModel : ViewModel
    {
        static SoftTransformPanelViewModel instance;
        /// <summary>
        /// The instance is created on first access, and its constructor subscribes to the
        /// application events.
        /// </summary>
        public static SoftTransformPanelViewModel Instance => instance ?? (instance = new SoftTransformPanelViewModel());

        double radius = 5;
        public double Radius { get => radius; set { if (SetProperty(value, ref radius)) { SoftTransformSettings.Radius = radius; } } }
        Color falloffColor = Colors.Black;

        double cvCountU = 2;
        /// <summary>
        /// Adding 0.5 and truncating rounds to the nearest integer, so 2.6 stores 3 and 3.1 stores
        /// 3.
        /// </summary>
        public double CvCountU { get => cvCountU; set { if (SetProperty(value, ref cvCountU)) { SoftTransformSettings.CvCountU = (int)(cvCountU + 0.5); } } }

        double cvCountV = 2;
        public double CvCountV { get => cvCountV; set { if (SetProperty(value, ref cvCountV)) { SoftTransformSettings.CvCountV = (int)(cvCountV + 0.5); } } }

        bool anythingSelected;
        bool surfacePointsSelected;
        bool otherPointsSelected;
        bool enabled;
        int distanceMode;
        bool measureDistanceAlong;
        int shape;
        bool showConstraintWidgets;

        private SoftTransformPanelViewModel()
        {
            RhinoApp.AppSettingsChanged += RhinoApp_AppSettingsChanged;
            RhinoApp.Idle += (_, __) => UpdatePointsSelected(RhinoDoc.ActiveDoc);
            ReadPropertiesFromSettings();
        }

        /// <summary>
        /// Only a brep with exactly one face counts as a soft-transform surface; a null object or a
        /// null geometry gives false.
        /// </summary>
        static bool IsSoftTransformSurface(RhinoObject obj)
        {
            return obj is BrepObject brep && brep.BrepGeometry?.Faces.Count == 1;
        }

        void UpdatePointsSelected(RhinoDoc doc)
        {
            bool anyPointsSelected = doc?.Objects.SelectedObjectsExist(ObjectType.Grip, false) == true;

            bool anythingSelected = anyPointsSelected || doc?.Objects.SelectedObjectsExist(ObjectType.AnyObject, true) == true;
            bool surfacePointsSelected = false, otherPointsSelected = false;

            // Grips are classified only when measuring along surfaces; otherwise both flags stay
            // false.
            if (anyPointsSelected && measureDistanceAlong)
            {
                foreach (var obj in doc.Objects.GetSelectedObjects(false, true))
                {
                    if (obj is GripObject gripObj)
                    {
                        // A grip is judged by its owner object; if FindId finds no owner, the grip
                        // counts as an "other" point.
                        if (IsSoftTransformSurface(doc.Objects.FindId(gripObj.OwnerId)))
                            surfacePointsSelected = true;
                        else
                            otherPointsSelected = true;
                    }
                    else if (!IsSoftTransformSurface(obj))
                        otherPointsSelected = true;

                    // Once both kinds are found, further objects cannot change the result, so the
                    // loop stops.
                    if (surfacePointsSelected && otherPointsSelected)
                        break;
                }
            }

            // If nothing changed, it returns early so the idle handler raises no notifications.
            if (Equals(anythingSelected, this.anythingSelected) && Equals(surfacePointsSelected, this.surfacePointsSelected) && Equals(otherPointsSelected, this.otherPointsSelected))
                return;

            this.anythingSelected = anythingSelected;
            this.surfacePointsSelected = surfacePointsSelected;
            this.otherPointsSelected = otherPointsSelected;

            RaiseUsesChanged();
        }

        void RaiseUsesChanged()
        {
            RaisePropertyChanged(nameof(UsesSurfaceCounts));
            RaisePropertyChanged(nameof(UsesRadius));
        }

        /// <summary>
        /// Example: with nothing selected, both Uses values are true. With measure-along on and
        /// only surface grips selected, UsesSurfaceCounts is true and UsesRadius is false. Adding a
        /// grip from a non-surface object makes both true.
        /// </summary>
        bool CountsApply => measureDistanceAlong && surfacePointsSelected;

        public bool UsesSurfaceCounts => !anythingSelected || CountsApply;
        public bool UsesRadius => !anythingSelected || !CountsApply || otherPointsSelected;

        void RhinoApp_AppSettingsChanged(object sender, EventArgs e)
        {
            ReadPropertiesFromSettings();
        }

        public bool Enabled { get => enabled; set { if (SetProperty(value, ref enabled, nameof(Enabled))) { SoftTransformSettings.Enabled = enabled; } } }

        void ReadPropertiesFromSettings()
        {
            Enabled = SoftTransformSettings.Enabled;
            Radius = SoftTransformSettings.Radius;
            Shape = SoftTransformSettings.Shape;

            var measureDist = SoftTransformSettings.MeasureDistanceAlong;
            // The DistanceMode setter also sets MeasureDistanceAlong when it changes; the explicit
            // set that follows covers the case where DistanceMode was already equal.
            DistanceMode = measureDist ? 1 : 0;
            MeasureDistanceAlong = measureDist;

            FalloffColor = SoftTransformSettings.FalloffColor.ToEto();
            CvCountU = SoftTransformSettings.CvCountU;
            CvCountV = SoftTransformSettings.CvCountV;
            ShowConstraintWidgets = SoftTransformSettings.ShowConstraintWidgets;
        }

        /// <summary>
        /// Only the value 1 means measuring along the surface; every other value maps to false.
        /// </summary>
        public int DistanceMode { get => distanceMode; set { if (SetProperty(value, ref distanceMode, nameof(DistanceMode))) { SoftTransformSettings.MeasureDistanceAlong = (distanceMode == 1); MeasureDistanceAlong = (distanceMode == 1); } } }

        /// <summary>
        /// The Uses values depend on this flag through CountsApply, so they are re-raised whenever
        /// it changes.
        /// </summary>
        public bool MeasureDistanceAlong { get => measureDistanceAlong; set { if (SetProperty(value, ref measureDistanceAlong, nameof(MeasureDistanceAlong))) { SoftTransformSettings.MeasureDistanceAlong = measureDistanceAlong; RaiseUsesChanged(); } } }

        public int Shape { get => shape; set { if (SetProperty(value, ref shape, nameof(Shape))) { SoftTransformSettings.Shape = shape; } } }

        public Color FalloffColor { get => falloffColor; set { if (SetProperty(value, ref falloffColor, nameof(FalloffColor))) { SoftTransformSettings.FalloffColor = falloffColor.ToSystemDrawing(); } } }

        public bool ShowConstraintWidgets { get => showConstraintWidgets; set { if (SetProperty(value, ref showConstraintWidgets, nameof(ShowConstraintWidgets))) { SoftTransformSettings.ShowConstraintWidgets = showConstraintWidgets; } } }
    }
}
