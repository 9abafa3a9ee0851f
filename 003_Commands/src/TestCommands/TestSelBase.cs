/*
 * Selects document objects whose user-text attributes match a key pattern, or a key and value
 * pattern, typed at the command line. Each subclass's RunCommand loads a persisted sub-object
 * toggle, prompts, saves the toggle, builds regex patterns with BuildRegexPattern, then hands off
 * to SelCommand, which calls SelFilter and SelSubObjectFilter per object. With the toggle off, a
 * block instance is selected whole when any object in its definition, nested blocks included,
 * matches; with it on, the matching direct definition parts are selected as sub-objects instead.
 * Subclasses supply only the attribute test, AttributesMatch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
namespace Commands.TestCommands
{
    /// <summary>Shared base for the Key and KeyValue selection commands. Supports full wildcard
    /// patterns (* ? ~) including literal matching via ~/~* /~?; a pattern of just * matches any value.</summary>
    public abstract class TestSelBase : SelCommand
    {
        /// <summary>
        /// Used both as the settings key and as the command-line option name.
        /// </summary>
        readonly string m_str_sub_object_selection = "SubObjectSelection";
        protected OptionToggle m_sub_object_selection;

        protected void LoadSubObjectToggle()
        {
            // Sub-object selection is on unless a saved value says otherwise.
            var sub_object_selection = Settings.GetBool(m_str_sub_object_selection, defaultValue: true);
            m_sub_object_selection = new OptionToggle(sub_object_selection, "No", "Yes");
        }

        protected void SaveSubObjectToggle()
        {
            Settings.SetBool(m_str_sub_object_selection, m_sub_object_selection.CurrentValue);
        }

        /// <summary>Text prompt shared by the key and key-value commands; loops while the options menu runs.</summary>
        protected Result PromptForString(string prompt, out string value)
        {
            var gs = new GetString();
            gs.SetCommandPrompt(prompt);

            // Each click on an option makes Get return Option; the loop re-adds the toggle, which
            // was updated through ref, and prompts again until a string is entered or the prompt
            // ends.
            do
            {
                gs.ClearCommandOptions();
                gs.AddOptionToggle(m_str_sub_object_selection, ref m_sub_object_selection);
            }
            while (gs.Get() == GetResult.Option);

            // On cancel or any other non-success result the value is null and that result is
            // passed back.
            if (gs.CommandResult() != Result.Success)
            {
                value = null;
                return gs.CommandResult();
            }

            value = gs.StringResult();
            return Result.Success;
        }

        protected override bool SelFilter(RhinoObject rhObj)
        {
            if (rhObj is null || rhObj.IsReference) return false;

            // The object's own attributes are checked first, with no top parent for formula
            // evaluation.
            if (AttributesMatch(rhObj, rhObj.Attributes, null))
                return true;

            if (rhObj is InstanceObject inst)
            {
                // With sub-object selection on, an instance that does not match itself is never
                // selected whole; its parts are left to SelSubObjectFilter.
                if (m_sub_object_selection.CurrentValue) return false;
                // A new visited set per instance, so each definition is searched at most once for
                // this object.
                return DefinitionContainsMatch(inst.InstanceDefinition, new HashSet<int>(), inst);
            }

            return false;
        }

        protected override bool SelSubObjectFilter(RhinoObject rhObj, List<ComponentIndex> indicesToSelect)
        {
            if (rhObj is null || rhObj.IsReference) return false;
            if (!m_sub_object_selection.CurrentValue) return false;
            if (rhObj is not InstanceObject inst) return false;

            var def = inst.InstanceDefinition;
            if (def is null) return false;

            var objs = def.GetObjects();
            // The component index is the part's position in GetObjects; only direct parts are
            // checked here, not objects inside nested blocks.
            for (int i = 0; i < objs.Length; i++)
            {
                var o = objs[i];
                if (o is null || o.IsReference) continue;
                if (AttributesMatch(o, o.Attributes, inst))
                    indicesToSelect.Add(new ComponentIndex(ComponentIndexType.InstanceDefinitionPart, i));
            }

            return indicesToSelect.Count > 0;
        }

        bool DefinitionContainsMatch(InstanceDefinition def, HashSet<int> visited, InstanceObject rootInstance)
        {
            // Add returns false for a definition index already visited, which stops cycles and
            // repeated searches.
            if (def is null || !visited.Add(def.Index)) return false;

            foreach (var o in def.GetObjects())
            {
                if (o is null || o.IsReference) continue;
                if (AttributesMatch(o, o.Attributes, rootInstance)) return true;
                // Nested blocks are searched recursively, still evaluating formulas against the
                // outermost instance.
                if (o is InstanceObject nested && DefinitionContainsMatch(nested.InstanceDefinition, visited, rootInstance))
                    return true;
            }

            return false;
        }

        protected abstract bool AttributesMatch(RhinoObject contextObj, ObjectAttributes attributes, RhinoObject topParent);

        protected static bool HasWildcard(string s) => s != null && (s.Contains("*") || s.Contains("?") || s.Contains("~"));

        /// <summary>
        /// Text wrapped in %&lt; and &gt;% is treated as a text-field formula to be evaluated
        /// before comparing.
        /// </summary>
        protected static bool IsFormula(string s) => s != null && s.StartsWith("%<") && s.EndsWith(">%");

        protected static string BuildRegexPattern(string input)
        {
            // An empty pattern matches only an empty string.
            if (string.IsNullOrEmpty(input))
                return "^$";

            // Without wildcards the input must match the whole string literally, e.g. "a.b"
            // becomes ^a\.b$.
            if (!HasWildcard(input))
                return "^" + Regex.Escape(input) + "$";

            switch (input)
            {
                // These two exact inputs give unanchored patterns that match any string containing
                // a literal ? or *.
                case "~?": return ".*\\?.*";
                case "~*": return ".*\\*.*";
            }

            // Escaped wildcards are swapped for private-use characters first so the * and ? rules
            // below leave them alone; any other ~ is dropped. Example: a~*b* becomes ^a\*b.*$.
            // Other regex characters are escaped so they match literally.
            var p = Regex.Escape(input
                .Replace("~?", "\uE001")
                .Replace("~*", "\uE002")
                .Replace("~", ""))
                .Replace("\\*", ".*")
                .Replace("\\?", ".")
                .Replace("\uE001", "\\?")
                .Replace("\uE002", "\\*");

            return "^" + p + "$";
        }
    }

    [CommandStyle(Style.Hidden)]
    public class TestSelKey : TestSelBase
    {
        /// <summary>
        /// Holds the most recently constructed instance.
        /// </summary>
        static TestSelKey m_instance;
        string Key { get; set; }
        string m_regex_pattern;

        public TestSelKey() { m_instance = this; }

        public static TestSelKey Instance => m_instance;

        public override string EnglishName => "TestSelKey";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            LoadSubObjectToggle();

            string str;
            Result gsResult = PromptForString("Enter text key", out str);
            if (gsResult != Result.Success) return gsResult;

            // The toggle is saved only after a successful prompt, so a cancel keeps the stored
            // choice.
            SaveSubObjectToggle();
            Key = str;

            // An empty key ends the command without selecting anything.
            if (string.IsNullOrEmpty(Key)) return Result.Nothing;

            m_regex_pattern = BuildRegexPattern(Key);
            return base.RunCommand(doc, mode);
        }

        /// <summary>
        /// True when any user-text key on the object matches the pattern, ignoring case; values are
        /// not looked at.
        /// </summary>
        protected override bool AttributesMatch(RhinoObject contextObj, ObjectAttributes attributes, RhinoObject topParent) => attributes.GetUserStrings().AllKeys.Any(k => Regex.IsMatch(k, m_regex_pattern, RegexOptions.IgnoreCase));
    }

    [CommandStyle(Style.Hidden)]
    public class TestSelKeyValue : TestSelBase
    {
        static TestSelKeyValue m_instance;

        string Key { get; set; }
        string Value { get; set; }

        string m_key_pattern;
        string m_value_pattern;

        public TestSelKeyValue() { m_instance = this; }

        public static TestSelKeyValue Instance => m_instance;

        public override string EnglishName => "TestSelKeyValue";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            LoadSubObjectToggle();

            string key;
            var gsResult = PromptForString("Enter text key", out key);
            if (gsResult != Result.Success) return gsResult;
            Key = key;
            // An empty key ends the command before the value is asked for.
            if (string.IsNullOrEmpty(Key)) return Result.Nothing;

            string value;
            gsResult = PromptForString("Enter text value", out value);
            if (gsResult != Result.Success) return gsResult;

            SaveSubObjectToggle();
            // A null value is treated as empty, which matches only empty values.
            Value = value ?? string.Empty;

            m_key_pattern = BuildRegexPattern(Key);
            m_value_pattern = BuildRegexPattern(Value);

            return base.RunCommand(doc, mode);
        }

        protected override bool AttributesMatch(
            RhinoObject contextObj, ObjectAttributes attributes, RhinoObject topParent)
        {
            var keyHasWildcard = HasWildcard(Key);
            var valueHasWildcard = HasWildcard(Value);

            var nvc = attributes.GetUserStrings();

            IEnumerable<string> keyCandidates;
            if (!keyHasWildcard)
            {
                // Without wildcards the key must be present, compared ignoring case, and the typed
                // key is then used for the lookup.
                var exact = nvc.AllKeys.Contains(Key, StringComparer.OrdinalIgnoreCase) ? new[] { Key } : Array.Empty<string>();
                keyCandidates = exact;
            }
            else
            {
                keyCandidates = nvc.AllKeys.Where(k => Regex.IsMatch(k, m_key_pattern, RegexOptions.IgnoreCase));
            }

            foreach (var keyName in keyCandidates)
            {
                var raw = attributes.GetUserString(keyName);
                // Skips keys whose value cannot be read.
                if (raw is null) continue;

                // Formulas are evaluated in the context of the object and its top-level parent, so
                // the same definition part can yield a different value in each instance.
                var effective = IsFormula(raw)
                    ? RhinoApp.ParseTextField(raw, contextObj, topParent)
                    : raw;

                // A value with wildcards is matched by regex; otherwise it must equal the
                // effective value, ignoring case.
                if (valueHasWildcard)
                {
                    if (!Regex.IsMatch(effective, m_value_pattern, RegexOptions.IgnoreCase))
                        continue;
                    return true;
                }

                if (string.Equals(effective, Value, StringComparison.OrdinalIgnoreCase))
                    return true;
            }

            return false;
        }
    }
}
