/*
 * A single shared view model mirrors Rhino's drag and soft-transform settings for a panel. When it
 * is created, and again on every application settings change, it copies values from
 * TransformSettings into its properties. Each setter asks SetProperty whether the value changed,
 * and only then writes it back to TransformSettings. DragPlane is the exception: it is not read
 * from settings, and a change runs a _DragMode command script instead.
 */
using Eto.Drawing;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.UI;
using System;

namespace Commands.UI
{
    internal class DragPanelViewModel : Rhino.UI.ViewModel
    {
        /// <summary>
        /// Created on the first read of Instance; every later read returns this same object.
        /// </summary>
        static DragPanelViewModel instance;
        public static DragPanelViewModel Instance
        {
            get
            {
                if (instance == null)
                {
                    instance = new DragPanelViewModel();
                }
                return instance;
            }
        }

        private DragPanelViewModel()
        {
            // Subscribing before the first read keeps the properties in step with any settings
            // changed after construction.
            RhinoApp.AppSettingsChanged += RhinoApp_AppSettingsChanged;
            ReadPropertiesFromsettings();
        }

        private void RhinoApp_AppSettingsChanged(object sender, EventArgs e)
        {
            ReadPropertiesFromsettings();
        }

        /// <summary>
        /// Assigns through the public setters, so a value that differs from the current field is
        /// stored, reported as changed and written back unchanged to TransformSettings, while an
        /// equal value does nothing.
        /// </summary>
        private void ReadPropertiesFromsettings()
        {
            DragStrengthEnabled = TransformSettings.DragStrengthEnabled;
            DragStrength = TransformSettings.DragStrength;

            SoftTransformEnabled = TransformSettings.SoftTransformEnabled;
            SoftTransformRadius = TransformSettings.SoftTransformRadius;
            SoftTransformShape = TransformSettings.SoftTransformShape;
            // The setting is a flag but the property is an index: true becomes 1 and false becomes
            // 0, the same mapping the SoftTransformDistanceMeasure setter reverses.
            SoftTransformDistanceMeasure = TransformSettings.SoftTransformMeasureDistanceAlong ? 1 : 0;
            // Settings hold a System.Drawing color, so it is converted to an Eto color here and
            // converted back in the setter.
            SoftTransformFalloffColor = TransformSettings.SoftTransformFalloffColor.ToEto();
            SoftTransformWeightU = TransformSettings.SoftTransformWeightU;
            SoftTransformWeightV = TransformSettings.SoftTransformWeightV;
        }

        /// <summary>
        /// Starts at 1, the "_C" option, and nothing here ever loads it from settings.
        /// </summary>
        int dragPlane = 1;
        bool dragStrengthEnabled = false;
        int dragStrength = 1;

        bool softTransformEnabled = false;
        double softTransformRadius = 5;
        int softTransformDistanceMeasure = 0;
        int softTransformShape = 0;
        Color softTransformFalloffColor = Colors.Black;
        double softTransformWeightU = 1;
        double softTransformWeightV = 1;

        public int DragPlane
        {
            get => dragPlane;
            set
            {
                // The script runs only when the stored value actually changes, so setting the
                // current plane again runs nothing.
                if (SetProperty(value, ref dragPlane))
                {
                    string cmd = "";
                    // Values 0 to 4 each pick one _DragMode option, for example 2 gives "_DragMode
                    // _V". Any other value leaves cmd empty, so no script runs, but the field
                    // still keeps that value.
                    switch (dragPlane)
                    {
                        case 0:
                            cmd = "_DragMode _W";
                            break;
                        case 1:
                            cmd = "_DragMode _C";
                            break;
                        case 2:
                            cmd = "_DragMode _V";
                            break;
                        case 3:
                            cmd = "_DragMode _U";
                            break;
                        case 4:
                            cmd = "_DragMode _O";
                            break;
                    }
                    if (!string.IsNullOrEmpty(cmd))
                    {
                        // The second argument turns command echo off.
                        RhinoApp.RunScript(cmd, false);
                    }
                }
            }
        }

        public bool DragStrengthEnabled
        {
            get => dragStrengthEnabled;
            set
            {
                if (SetProperty(value, ref dragStrengthEnabled))
                {
                    TransformSettings.DragStrengthEnabled = dragStrengthEnabled;
                }
            }
        }

        public int DragStrength
        {
            get => dragStrength;
            set
            {
                // Clamped before comparing, so 0 becomes 1 and 250 becomes 100. Setting 150 while
                // already at 100 then counts as no change and writes nothing.
                int v = RhinoMath.Clamp(value, 1, 100);
                if (SetProperty(v, ref dragStrength))
                {
                    TransformSettings.DragStrength = dragStrength;
                }
            }
        }

        public bool SoftTransformEnabled
        {
            get => softTransformEnabled;
            set
            {
                if (SetProperty(value, ref softTransformEnabled))
                {
                    TransformSettings.SoftTransformEnabled = softTransformEnabled;
                }
            }
        }

        public double SoftTransformRadius
        {
            get => softTransformRadius;
            set
            {
                // Unlike DragStrength, the radius is not range-checked and goes to
                // TransformSettings as given.
                if (SetProperty(value, ref softTransformRadius))
                {
                    TransformSettings.SoftTransformRadius = softTransformRadius;
                }
            }
        }
        public int SoftTransformDistanceMeasure
        {
            get => softTransformDistanceMeasure;
            set
            {
                if (SetProperty(value, ref softTransformDistanceMeasure))
                {
                    // Only 1 maps to true. Any other index, such as 2, writes false while the
                    // field keeps 2.
                    TransformSettings.SoftTransformMeasureDistanceAlong = softTransformDistanceMeasure == 1;
                }
            }
        }
        public int SoftTransformShape
        {
            get => softTransformShape;
            set
            {
                if (SetProperty(value, ref softTransformShape))
                {
                    TransformSettings.SoftTransformShape = softTransformShape;
                }
            }
        }

        public Color SoftTransformFalloffColor
        {
            get => softTransformFalloffColor;
            set
            {
                if (SetProperty(value, ref softTransformFalloffColor))
                {
                    // Converted back to System.Drawing, the reverse of the ToEto call used when
                    // reading settings.
                    TransformSettings.SoftTransformFalloffColor = softTransformFalloffColor.ToSystemDrawing();
                }
            }
        }
        public double SoftTransformWeightU
        {
            get => softTransformWeightU;
            set
            {
                if (SetProperty(value, ref softTransformWeightU))
                {
                    TransformSettings.SoftTransformWeightU = softTransformWeightU;
                }
            }
        }
        public double SoftTransformWeightV
        {
            get => softTransformWeightV;
            set
            {
                if (SetProperty(value, ref softTransformWeightV))
                {
                    TransformSettings.SoftTransformWeightV = softTransformWeightV;
                }
            }
        }
    }
}
