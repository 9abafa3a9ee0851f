/*
 * Holds one named set of continuity evaluation and display settings, and persists a dictionary of
 * them keyed by profile name as one JSON string in Rhino's application settings. The conduit reads
 * tolerances, colors, graph scale and display switches from the current profile on every redraw.
 * TryLoad and Save are the persistence points: Save writes the whole dictionary, and TryLoad reads
 * it back and makes sure a "Default" entry exists.
 */
using Eto.Drawing;
using Newtonsoft.Json;
using Rhino;
using System.Collections.Generic;
using System.Diagnostics.Eventing.Reader;
using static System.Net.Mime.MediaTypeNames;

namespace Commands.Commands
{
    internal class EvaluationSettingsProfile
    {
        /// <summary>
        /// Only TextDotHeight raises PropertyChanged, and only when its value actually changes;
        /// every other setter is silent, so listeners get no notice for them.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
        /// <summary>
        /// Each access builds a new instance with default values, so edits to the returned object
        /// don't affect later reads.
        /// </summary>
        public static EvaluationSettingsProfile Default { get => new EvaluationSettingsProfile { Name = "Default" }; }

        public string Name { get; set; }

        /// <summary>
        /// Newtonsoft.Json skips non-public members by default; JsonProperty opts each internal
        /// setting into serialization, while the public Name is serialized without it.
        /// </summary>
        [JsonProperty]
        internal int Samples { get; set; } = 50;

        [JsonProperty]
        internal double DTol { get; set; } = 0.001;

        [JsonProperty]
        internal double DMax { get; set; } = 0.02;

        [JsonProperty]
        internal double ATol { get; set; } = 0.2;

        [JsonProperty]
        internal double AMax { get; set; } = 20.0;

        [JsonProperty]
        internal double CRTol { get; set; } = 0.05;

        [JsonProperty]
        internal double CRMax { get; set; } = 0.2;

        [JsonProperty]
        internal double FlatRadius { get; set; } = 1000;

        [JsonProperty]
        internal int WireThickness { get; set; } = 3;

        [JsonProperty]
        internal Color G0Color { get; set; } = Eto.Drawing.Color.FromArgb(190, 190, 190, 255);

        [JsonProperty]
        internal Color G1Color { get; set; } = Eto.Drawing.Color.FromArgb(127, 127, 255, 255);

        [JsonProperty]
        internal Color G2Color { get; set; } = Colors.White;

        [JsonProperty]
        internal Color FailColor { get; set; } = Colors.Red;

        [JsonProperty]
        internal bool ShowZebra { get; set; } = false;

        [JsonProperty]
        internal double GraphScale { get; set; } = 1.00;

        private int _textDotHeight = 10;
        [JsonProperty]
        internal int TextDotHeight
        {
            get => _textDotHeight;
            set
            {
                if (_textDotHeight != value)
                {
                    _textDotHeight = value;
                    OnPropertyChanged(nameof(TextDotHeight));
                }
            }
        }

        [JsonProperty]
        internal ConduitItems labelsOrGraph { get; set; } = ConduitItems.Both;

        [JsonProperty]
        internal bool ConduitVisible { get; set; } = true;

        [JsonProperty]
        internal bool ShowGoodEdges { get; set; } = true;

        [JsonProperty]
        internal bool ShowFiltered { get; set; } = false;

        [JsonProperty]
        internal ContinuityType DotMode { get; set; } = ContinuityType.G0;

        [JsonProperty]
        internal bool AutoUpdate { get; set; } = true;

        [JsonProperty]
        internal int ZoomLevel { get; set; } = 0;

        [JsonProperty]
        internal bool DisplaySettingsExpanded { get; set; } = false;

        [JsonProperty]
        internal bool EvaluationSettingsExpanded { get; set; } = false;


        /// <summary>
        /// Returns false when no "ui-state" string is stored or deserialization yields null;
        /// invalid JSON makes JsonConvert throw rather than return false. A loaded dictionary
        /// missing "Default" gets a fresh profile under that key.
        /// </summary>
        public static bool TryLoad(out Dictionary<string, EvaluationSettingsProfile> settings)
        {
            settings = null;
            var settingskey = PersistentSettings.RhinoAppSettings.AddChild("GlobalEdgeContinuity");
            if (!settingskey.TryGetString("ui-state", out var json))
                return false;

            if (json == null)
                return false;
            settings = JsonConvert.DeserializeObject<Dictionary<string, EvaluationSettingsProfile>>(json);
            if (settings != null && !settings.ContainsKey("Default")) settings.Add("Default", new EvaluationSettingsProfile());
            return settings != null;
        }

        /// <summary>
        /// Serializes the whole dictionary in compact form and overwrites the stored "ui-state"
        /// string, so profiles removed from the dictionary disappear from settings too.
        /// </summary>
        public static bool Save(IDictionary<string, EvaluationSettingsProfile> profiles )
        {
            var settingskey = PersistentSettings.RhinoAppSettings.AddChild("GlobalEdgeContinuity");
            var json = JsonConvert.SerializeObject(profiles, Formatting.None);
            if (string.IsNullOrEmpty(json))
                return false;
            settingskey.SetString("ui-state", json);
            return true;
        }


    }
}
