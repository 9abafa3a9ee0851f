/*
 * Holds the settings for edge continuity evaluation and the rows it shows. EvalRow keeps one row's
 * numbers and their formatted text, and Update overwrites them only when something differs.
 * EvaluationSettingsProfile is a named set of tolerances, colors, per-type graph scales and panel
 * state. The list of profiles is written as one JSON object keyed by profile name into the
 * "ui-state" string of the "GlobalEdgeContinuity" settings child. It is read back the same way,
 * with a "Default" profile added when the stored set lacks one.
 */
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using static Rhino.PersistentSettings;
using Color = System.Drawing.Color;
using EtoColor = Eto.Drawing.Color;


namespace Commands.Commands.GlobalEdgeContinuity
{
    /// <summary>
    /// One result row: the Id and its text are fixed at construction, while the three values and
    /// their texts can be replaced through Update.
    /// </summary>
    internal sealed class EvalRow
    {
        public EvalRow(int id, double dist, double tan, double rel,
                         string idText, string distText, string tanText, string relText)
        {
            Id = id;
            Dist = dist;
            Tan = tan;
            Rel = rel;
            IdText = idText;
            DistText = distText;
            TanText = tanText;
            RelText = relText;
        }

        public int Id { get; }            


        public double Dist { get; private set; }
        public double Tan { get; private set; }
        public double Rel { get; private set; }

        public string IdText { get; }         
        public string DistText { get; private set; }
        public string TanText { get; private set; }
        public string RelText { get; private set; }

        /// <summary>
        /// Returns false when all six values already match, so the caller can tell an unchanged row
        /// from a changed one. Doubles are compared with ==, so a row holding NaN in any value
        /// never matches and always reports a change.
        /// </summary>
        internal bool Update(EvalRow row)
        {
            if (DistText == row.DistText && TanText == row.TanText && RelText == row.RelText &&
                    Dist == row.Dist && Tan == row.Tan && Rel == row.Rel)
                return false;


            Dist = row.Dist; Tan = row.Tan; Rel = row.Rel;
            DistText = row.DistText; TanText = row.TanText; RelText = row.RelText;
            return true;
        }
    }
    /// <summary>
    /// The properties are internal but carry JsonProperty, which makes Newtonsoft.Json read and
    /// write them despite their access level.
    /// </summary>
    internal class EvaluationSettingsProfile
    {
        // Model
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal int Samples { get; set; } = 50;


        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double DTol { get; set; } = 1e-3;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double DMax { get; set; } = 2e-2;

        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double ATol { get; set; } = 0.2;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double AMax { get; set; } = 20.0;         // degrees

        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double CRTol { get; set; } = 5e-2;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double CRMax { get; set; } = 2e-1;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double FlatRadius { get; set; } = 1000.0;   // infinite‑radius sentinel
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal int WireThickness { get; set; } = 3;        // pixels
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal EtoColor G0Color { get; set; } = EtoColor.FromArgb(190, 190, 190, 255);
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal EtoColor G1Color { get; set; } = EtoColor.FromArgb(127, 127, 255, 255);
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal EtoColor G2Color { get; set; } = Eto.Drawing.Colors.White;      // White
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal EtoColor FailColor { get; set; } = Eto.Drawing.Colors.Red;        // Red

        /// <summary>
        /// Builds a new instance on each call, so changing one Default profile leaves later ones
        /// untouched.
        /// </summary>
        public static EvaluationSettingsProfile Default => new EvaluationSettingsProfile { Name = "Default" };

        public string Name { get; set; }

        // --- Legacy single graph scale, applied to all continuity types
        [Newtonsoft.Json.JsonProperty("GraphScale")]
        private double LegacyGraphScale
        {
            // Write-only: a "GraphScale" key in stored JSON sets all three graph scales to one
            // value. With no getter, the key is read but never written back.
            set
            {
                G0GraphScale = G1GraphScale = G2GraphScale = value;
            }
        }

        // Accessor
        internal double GetGraphScale(ContinuityType type) => type switch
        {
            ContinuityType.G1 => G1GraphScale,
            ContinuityType.G2 => G2GraphScale,
            _ => G0GraphScale
        };

        /// <summary>
        /// Any type other than G1 and G2 writes the G0 scale, mirroring GetGraphScale.
        /// </summary>
        internal void SetGraphScale(ContinuityType type, double value)
        {
            switch (type)
            {
                case ContinuityType.G1: G1GraphScale = value; break;
                case ContinuityType.G2: G2GraphScale = value; break;
                default: G0GraphScale = value; break;
            }
        }

        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double G0GraphScale { get; set; } = 1.0;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double G1GraphScale { get; set; } = 1.0;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal double G2GraphScale { get; set; } = 1.0;

        // --- UI-state fields ---
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal bool ShowFiltered { get; set; }
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal ConduitItems labelsOrGraph { get; set; } = ConduitItems.Both;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal bool ConduitVisible { get; set; } = true;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal bool ShowGoodEdges { get; set; } = true;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal int TextDotHeight { get; set; } = 10;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal ContinuityType DotMode { get; set; }
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal bool AutoUpdate { get; set; } = true;
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal int ZoomLevel { get; set; }

        // --- QoL fields ---
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal bool DisplaySettingsExpanded { get; set; }
        [Newtonsoft.Json.JsonPropertyAttribute]
        internal bool EvaluationSettingsExpanded { get; set; }

        /// <summary>
        /// Returns false only when no "ui-state" string is stored. Otherwise the list always holds
        /// a "Default" profile, because FromJson adds one.
        /// </summary>
        public static bool TryLoad(out List<EvaluationSettingsProfile> profiles)
        {
            profiles = null;
            // AddChild yields the same named child that Save writes to, so load and save meet on
            // one key.
            var settings = PersistentSettings.RhinoAppSettings.AddChild("GlobalEdgeContinuity");
            if ( !settings.TryGetString("ui-state", out var ui_state) || ui_state == null )
                return false;

            profiles = FromJson(ui_state);

            return true;
        }

        internal static List<EvaluationSettingsProfile> FromJson(string json)
        {
            // The stored form is a dictionary from profile name to profile, as ToJson writes it.
            var d = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, EvaluationSettingsProfile>>(json);
            // For example, JSON holding only "Work" comes back as two profiles, "Work" and a fresh
            // "Default".
            if (!d.ContainsKey("Default"))
                d.Add("Default", Default);
            return d.Values.ToList();
        }

        
        public static bool Save(IEnumerable<EvaluationSettingsProfile> profiles)
        {
            var settings = PersistentSettings.RhinoAppSettings.AddChild("GlobalEdgeContinuity");
            // The string is written only when serialization returns a non-empty string.
            var ui_state = ToJson(profiles);
            if (string.IsNullOrEmpty(ui_state))
                return false;
            
            settings.SetString("ui-state", ui_state);

            return true;
        }

        internal static string ToJson(IEnumerable<EvaluationSettingsProfile> profiles)
        {            
            var d = new Dictionary<string, EvaluationSettingsProfile>();
            // Profiles sharing a Name overwrite each other, so only the last one with that name is
            // saved. A null Name makes the dictionary indexer throw.
            foreach (var p in profiles)
                d[p.Name] = p;
            return Newtonsoft.Json.JsonConvert.SerializeObject(d,Newtonsoft.Json.Formatting.None);
        }


        public EvaluationSettingsProfile() { }
        /// <summary>
        /// Copies every instance property, public or not, that has both a getter and a setter, so
        /// the copy gets the source's Name and graph scales. A null source leaves the defaults in
        /// place.
        /// </summary>
        public EvaluationSettingsProfile(EvaluationSettingsProfile source)
        {
            if (source == null) return;
            foreach (var p in GetType().GetProperties(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance))
            {
                // LegacyGraphScale has no getter and is skipped; the three graph scales it feeds
                // are copied directly.
                if (p.CanWrite && p.CanRead)
                    p.SetValue(this, p.GetValue(source));
            }
        }
    }
}
