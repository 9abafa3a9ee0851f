/*
 * Wraps an Eto TextArea as a code editor and turns its raw text changes into edit events, popups
 * and find results. Each change of the TextArea is diffed against the last reported text to get
 * one replaced range, which is reported with a new version number. A single typed character can
 * then open completion or signature help, or refilter an open completion list. Providers are asked
 * asynchronously, and their answers are applied on the UI thread through InvokeAsync. Find keeps
 * the matches of the last search with their offsets, and every reported edit drops them, so
 * replacing needs a fresh search.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Ed.Common;
using Ed.Core.Json2DotnetTypes;
using Ed.Eto.forms;
using Eto.Drawing;
using Eto.Forms;

namespace Ed.Eto
{
    /// <summary>
    /// The code editor control: the text, its markers and theme, the completion and signature help
    /// popups, and find and replace. Typing a completion trigger opens the completion popup with
    /// the items the completion provider gives for the caret offset; typing "(" opens signature
    /// help, "," moves to the next parameter and ")" closes it.
    /// </summary>
    public class EdEditor : Panel
    {
        readonly TextArea _text;
        /// <summary>
        /// The text as of the last reported edit: the base OnTextAreaChanged diffs against, updated
        /// only in OnContentChanged.
        /// </summary>
        string _lastText = string.Empty;
        /// <summary>
        /// Grows by one per reported edit, so the first edit has version 1.
        /// </summary>
        int _versionId;
        /// <summary>
        /// _settingText drops the diff while the Text setter reports the whole text itself;
        /// _suppressTriggers keeps the report but opens no popup.
        /// </summary>
        bool _settingText;
        bool _suppressTriggers;
        BuiltInTheme _theme = BuiltInTheme.VisualStudioLight;

        AutocompleteWindow _autocomplete;
        IList<CompletionItem> _completionItems = new List<CompletionItem>();
        /// <summary>
        /// Offset where the completed word starts, or -1 while no completion popup is open.
        /// </summary>
        int _completionStart = -1;

        SignatureHelpWindow _signatureHelp;

        readonly List<FindMatch> _findMatches = new List<FindMatch>();
        /// <summary>
        /// Index in _findMatches of the selected match, or -1 for none.
        /// </summary>
        int _findSelected = -1;
        Regex _findRegex;

        List<(int Line, DiagnosticSeverity Severity, string Message)> _markers = new List<(int, DiagnosticSeverity, string)>();

        public EdEditor()
        {
            _text = new TextArea { AcceptsTab = true, AcceptsReturn = true, Wrap = false };
            _text.TextChanged += OnTextAreaChanged;
            _text.KeyDown += OnTextAreaKeyDown;
            Content = _text;
            // Gives the TextArea the colours of the starting theme, VisualStudioLight, which falls
            // to the default branch.
            ApplyTheme();
        }

        #region Text

        public string Text
        {
            get => _text.Text ?? string.Empty;
            set
            {
                // Text set from code is a whole new model: popups close and no trigger runs.
                _settingText = true;
                try
                {
                    CloseCompletions();
                    CloseSignatureHelp();
                    _text.Text = value ?? string.Empty;
                    _text.CaretIndex = 0;
                    // The length is the old text's, since _lastText is not yet updated: the whole
                    // old text is reported as replaced by the new one.
                    OnContentChanged(0, _lastText.Length, value ?? string.Empty);
                }
                finally { _settingText = false; }
            }
        }

        public int CaretIndex
        {
            get => _text.CaretIndex;
            set
            {
                // Moving the caret leaves no text selected.
                var index = Math.Max(0, Math.Min(value, Text.Length));
                _text.CaretIndex = index;
                // The range's end is inclusive, as in Select, so index to index - 1 is an empty
                // selection at the caret.
                _text.Selection = new Range<int>(index, index - 1);
            }
        }

        public bool ReadOnly
        {
            get => _text.ReadOnly;
            set => _text.ReadOnly = value;
        }

        /// <summary>
        /// Whether the Tab key indents with spaces, to the next tab stop, instead of a tab.
        /// </summary>
        public bool IndentWithSpaces { get; set; }

        public int TabSize { get; set; } = 4;

        /// <summary>
        /// Characters that open the completion popup when typed.
        /// </summary>
        public IEnumerable<char> CompletionTriggers { get; set; } = new[] { '.' };

        /// <summary>
        /// Gives the completions at a text offset.
        /// </summary>
        public Func<int, Task<IList<CompletionItem>>> CompletionProvider { get; set; }

        /// <summary>
        /// Gives the signatures of the call at a text offset.
        /// </summary>
        public Func<int, Task<IList<SignatureHelpItem>>> SignatureHelpProvider { get; set; }

        /// <summary>
        /// Raised after each edit, by typing or from code.
        /// </summary>
        public event EventHandler TextChanged;

        internal event EventHandler<ModelContentChangedEventArgs> ModelContentChanged;
        internal event EventHandler<KeyDownEventArgs> EditorKeyDown;

        /// <summary>
        /// Types text at the caret, replacing the selection, as the keyboard or a paste does.
        /// </summary>
        public void InsertText(string text)
        {
            var current = Text;
            var selection = _text.Selection;
            int start = CaretIndex, length = 0;
            // The selection is replaced only when it lies inside the text and the caret is at its
            // start, inside it, or just past its end; otherwise the text goes in at the caret and
            // nothing is replaced.
            if (selection.Length() > 0 && selection.Start >= 0 && selection.End < current.Length && selection.Start <= CaretIndex && CaretIndex <= selection.End + 1)
            {
                start = selection.Start;
                length = selection.Length();
            }
            start = Math.Max(0, Math.Min(start, current.Length));
            // Setting the TextArea's text raises OnTextAreaChanged, so this is reported as an
            // edit, and one inserted character can open a popup just as typing does.
            _text.Text = current.Substring(0, start) + text + current.Substring(start + length);
            CaretIndex = start + text.Length;
        }

        void OnTextAreaChanged(object sender, EventArgs e)
        {
            var text = Text;
            // The change is the span between the common start and the common end of the old and
            // the new text.
            int prefix = 0;
            int max = Math.Min(text.Length, _lastText.Length);
            while (prefix < max && text[prefix] == _lastText[prefix]) prefix++;
            int suffix = 0;
            while (suffix < max - prefix && text[text.Length - 1 - suffix] == _lastText[_lastText.Length - 1 - suffix]) suffix++;
            var inserted = text.Substring(prefix, text.Length - prefix - suffix);
            var removed = _lastText.Length - prefix - suffix;
            // While the Text setter runs, this diff is dropped; the setter reports the change
            // itself.
            if (_settingText)
                return;
            OnContentChanged(prefix, removed, inserted);
            if (_suppressTriggers)
                return;
            // Only a single inserted character with nothing removed counts as typing, and the
            // caret is then put just past it. Any other edit, such as a paste or a backspace, only
            // refilters an open completion list.
            if (inserted.Length == 1 && removed == 0)
                OnCharTyped(inserted[0], prefix + 1);
            else if (_autocomplete != null && !_autocomplete.FormHasBeenClosed)
                UpdateCompletionFilter(prefix + inserted.Length);
        }

        /// <summary>
        /// An edit made by the editor itself (a completion put in, a replace) is reported as an
        /// edit but opens no popup.
        /// </summary>
        void SetTextNoTriggers(string text)
        {
            _suppressTriggers = true;
            try { _text.Text = text; }
            finally { _suppressTriggers = false; }
        }

        void OnContentChanged(int offset, int length, string text)
        {
            // Text here is the new text, which becomes the base of the next diff.
            _lastText = Text;
            // Edits move the text under the found matches: they are searched again on demand.
            _findMatches.Clear();
            _findSelected = -1;
            // Each event carries exactly one change; ModelContentChanged is raised before
            // TextChanged.
            var change = new ModelContentChangedEvent { versionId = ++_versionId };
            change.changes.Add(new ModelContentChange { rangeOffset = offset, rangeLength = length, text = text });
            ModelContentChanged?.Invoke(this, new ModelContentChangedEventArgs(change));
            TextChanged?.Invoke(this, EventArgs.Empty);
        }

        void OnTextAreaKeyDown(object sender, KeyEventArgs e)
        {
            var keyEvent = new KeyboardEvent
            {
                key = e.KeyChar != default(char) ? e.KeyChar.ToString() : e.Key.ToString(),
                ctrlKey = e.Control,
                shiftKey = e.Shift,
                altKey = e.Alt
            };
            // Listeners see every key, including those an open popup takes below.
            EditorKeyDown?.Invoke(this, new KeyDownEventArgs(keyEvent));

            // The completion popup is checked first, so with both popups open it takes Up, Down
            // and Escape; Enter and Tab accept a completion only while items are shown.
            if (_autocomplete != null && !_autocomplete.FormHasBeenClosed && _autocomplete.HasCompletionItems)
            {
                switch (e.Key)
                {
                    case Keys.Down: _autocomplete.NextSelectedItem(); e.Handled = true; return;
                    case Keys.Up: _autocomplete.PreviousSelectedItem(); e.Handled = true; return;
                    case Keys.Enter:
                    case Keys.Tab: AcceptCompletion(); e.Handled = true; return;
                    case Keys.Escape: CloseCompletions(); e.Handled = true; return;
                }
            }
            if (_signatureHelp != null && !_signatureHelp.FormHasBeenClosed)
            {
                switch (e.Key)
                {
                    case Keys.Down: _signatureHelp.NextSignature(); e.Handled = true; return;
                    case Keys.Up: _signatureHelp.PreviousSignature(); e.Handled = true; return;
                    case Keys.Escape: CloseSignatureHelp(); e.Handled = true; return;
                }
            }
            // Ctrl+Space asks for completions without waiting; the result arrives later through
            // InvokeAsync.
            if (e.Key == Keys.Space && e.Control)
            {
                _ = ShowCompletionsAsync();
                e.Handled = true;
            }
            else if (e.KeyData == Keys.Tab && IndentWithSpaces && !ReadOnly)
            {
                // KeyData equal to Tab means no modifier is held. The column is made 0-based, and
                // enough spaces go in to reach the next multiple of TabSize: with TabSize 4 and
                // the caret at column 7 (0-based 6), 4 - 6 % 4 = 2 spaces.
                var column = OffsetToPosition(Text, CaretIndex).Column - 1;
                InsertText(new string(' ', TabSize - column % TabSize));
                e.Handled = true;
            }
        }

        void OnCharTyped(char c, int caret)
        {
            // Setting CaretIndex also clears any selection.
            CaretIndex = caret;
            // A trigger character opens completion and skips everything below, including the '('
            // and ')' handling if it is also a trigger.
            if (CompletionTriggers.Contains(c))
            {
                _ = ShowCompletionsAsync();
                return;
            }
            switch (c)
            {
                case '(':
                    _ = ShowSignatureHelpAsync();
                    break;
                case ',':
                    // A comma moves to the next parameter only while signature help shows items.
                    if (HasSignatureHelp)
                        _signatureHelp.ActiveParameterIndex = _signatureHelp.ActiveParameterIndex + 1;
                    break;
                case ')':
                    CloseSignatureHelp();
                    break;
            }
            // A non-word character such as '(' or ',' closes an open completion list through
            // UpdateCompletionFilter.
            if (_autocomplete != null && !_autocomplete.FormHasBeenClosed)
                UpdateCompletionFilter(caret);
        }

        #endregion

        #region Theme and markers

        public BuiltInTheme Theme
        {
            get => _theme;
            set
            {
                // ThemeChanged is raised only when the theme really changes.
                if (_theme == value)
                    return;
                _theme = value;
                ApplyTheme();
                ThemeChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public event EventHandler ThemeChanged;

        void ApplyTheme()
        {
            switch (_theme)
            {
                case BuiltInTheme.VisualStudioDark:
                    _text.BackgroundColor = Color.FromArgb(0x1E, 0x1E, 0x1E);
                    _text.TextColor = Color.FromArgb(0xD4, 0xD4, 0xD4);
                    break;
                case BuiltInTheme.HighContrastBlack:
                    _text.BackgroundColor = Colors.Black;
                    _text.TextColor = Colors.White;
                    break;
                // Every theme other than the two above, VisualStudioLight included, is black text
                // on white.
                default:
                    _text.BackgroundColor = Colors.White;
                    _text.TextColor = Colors.Black;
                    break;
            }
            // The panel's background follows the text area's.
            BackgroundColor = _text.BackgroundColor;
        }

        /// <summary>
        /// The diagnostics shown on the text's lines (line numbers start at 1).
        /// </summary>
        public IReadOnlyList<(int Line, DiagnosticSeverity Severity, string Message)> Markers => _markers;

        public void SetMarkers(IEnumerable<(int Line, DiagnosticSeverity Severity, string Message)> markers)
        {
            // Markers are kept in a new list, sorted by line and then severity; null clears them.
            _markers = markers?.OrderBy(m => m.Line).ThenBy(m => m.Severity).ToList()
                ?? new List<(int, DiagnosticSeverity, string)>();
        }

        #endregion

        #region Completion

        public bool HasCompletions => _autocomplete != null && !_autocomplete.FormHasBeenClosed && _autocomplete.HasCompletionItems;

        /// <summary>
        /// The items the provider gave for the open popup.
        /// </summary>
        public IList<CompletionItem> CompletionItems => _completionItems;

        public CompletionItem SelectedCompletionItem => HasCompletions ? _autocomplete.SelectedCompletionItem : null;

        public async Task ShowCompletionsAsync()
        {
            if (CompletionProvider is null)
                return;
            var caret = CaretIndex;
            // The word typed before the caret is completed whole: the items are asked for at its
            // start, filtered by it, and put in its place.
            var text = Text;
            // The clamp keeps the scan inside the text. Example: in "foo.ba" with the caret at 6,
            // the scan walks back over "ba" to start 4, so the provider is asked at 4.
            var start = Math.Min(caret, text.Length);
            while (start > 0 && (char.IsLetterOrDigit(text[start - 1]) || text[start - 1] == '_'))
                start--;
            // A null answer from the provider counts as no items.
            var items = await CompletionProvider(start) ?? new List<CompletionItem>();
            // The popup is touched only on the UI thread.
            await InvokeAsync(() =>
            {
                // No items close any open popup.
                if (items.Count == 0)
                {
                    CloseCompletions();
                    return;
                }
                // An open popup is reused; only a newly shown one is counted in Ed's statistics.
                if (_autocomplete == null || _autocomplete.FormHasBeenClosed)
                {
                    _autocomplete = new AutocompleteWindow(() => { });
                    _autocomplete.SetWindowLocation(0, 0);
                    _autocomplete.Show();
                    Ed.CountCompletionPopup();
                }
                _completionItems = items;
                _completionStart = start;
                _autocomplete.SetCompletionItems(items);
                // The caret read before the provider ran filters the list by the part of the word
                // already typed, "ba" in the example above.
                if (caret > start)
                    UpdateCompletionFilter(caret);
                CompletionsShown?.Invoke(this, EventArgs.Empty);
            });
        }

        public event EventHandler CompletionsShown;

        void UpdateCompletionFilter(int caret)
        {
            // A caret before the word's start, as after backspacing past it, ends completion.
            if (caret < _completionStart)
            {
                CloseCompletions();
                return;
            }
            var typed = Text.Substring(_completionStart, Math.Min(caret, Text.Length) - _completionStart);
            // A typed non-word character means the word is finished, so the popup closes.
            if (typed.Any(ch => !char.IsLetterOrDigit(ch) && ch != '_'))
            {
                CloseCompletions();
                return;
            }
            // A filter restarts from the whole list, so a backspace can widen the matches again.
            _autocomplete.FilterCompletionItems(typed, true);
        }

        /// <summary>
        /// Puts the selected completion in place of the word typed since the popup opened.
        /// </summary>
        public void AcceptCompletion()
        {
            // The item and start are read before CloseCompletions, which resets both.
            var item = SelectedCompletionItem;
            var start = _completionStart;
            CloseCompletions();
            // No selected item, which is also the case when no popup is open, leaves the text as
            // it is.
            if (item is null)
                return;
            var current = Text;
            // The end is the caret, clamped to the text and never before start.
            var end = Math.Max(start, Math.Min(CaretIndex, current.Length));
            _text.Selection = new Range<int>(start, end - 1);
            var insert = item.insertText ?? item.label;
            // The word from start to the caret is replaced without triggers, so an insert text
            // holding '.' or '(' opens no popup. Example: "foo.ba" with start 4, caret 6 and item
            // "bar" gives "foo.bar" with the caret at 7.
            SetTextNoTriggers(current.Substring(0, start) + insert + current.Substring(end));
            CaretIndex = start + insert.Length;
        }

        public void NextCompletion() { if (HasCompletions) _autocomplete.NextSelectedItem(); }

        public void PreviousCompletion() { if (HasCompletions) _autocomplete.PreviousSelectedItem(); }

        public void CloseCompletions()
        {
            // The field is cleared before the window closes, and a window that is already closed
            // is not closed again.
            var window = _autocomplete;
            _autocomplete = null;
            _completionStart = -1;
            if (window != null && !window.FormHasBeenClosed)
                window.Close();
        }

        #endregion

        #region Signature help

        public bool HasSignatureHelp => _signatureHelp != null && !_signatureHelp.FormHasBeenClosed && _signatureHelp.HasSignatureHelpItems;

        public IList<SignatureHelpItem> SignatureHelpItems => _signatureHelp?.SignatureHelpItems ?? (IList<SignatureHelpItem>)new List<SignatureHelpItem>();

        public int ActiveSignature => _signatureHelp?.ActiveSignature ?? -1;

        public int ActiveParameter => _signatureHelp?.ActiveParameterIndex ?? -1;

        public void NextSignature() => _signatureHelp?.NextSignature();

        public async Task ShowSignatureHelpAsync()
        {
            if (SignatureHelpProvider is null)
                return;
            var caret = CaretIndex;
            // Signatures are asked for at the caret itself, not at a word start.
            var items = await SignatureHelpProvider(caret) ?? new List<SignatureHelpItem>();
            await InvokeAsync(() =>
            {
                if (items.Count == 0)
                {
                    CloseSignatureHelp();
                    return;
                }
                if (_signatureHelp == null || _signatureHelp.FormHasBeenClosed)
                {
                    _signatureHelp = new SignatureHelpWindow(() => { });
                    _signatureHelp.Show();
                    Ed.CountSignaturePopup();
                }
                // The window gets the caret's line and column, both counted from 1.
                var position = OffsetToPosition(Text, caret);
                _signatureHelp.SetSignatureHelpItems(items, (position.Line, position.Column));
                SignatureHelpShown?.Invoke(this, EventArgs.Empty);
            });
        }

        public event EventHandler SignatureHelpShown;

        public void CloseSignatureHelp()
        {
            var window = _signatureHelp;
            _signatureHelp = null;
            if (window != null && !window.FormHasBeenClosed)
                window.Close();
        }

        #endregion

        #region Find and replace

        sealed class FindMatch
        {
            public int Offset;
            public int Length;
            public Match Match;
        }

        /// <summary>
        /// Finds every match of the search in the text. Each match gives its text and groups, its
        /// start line and column, its end line and column (from 1), and whether it is the match
        /// selected: the first after the caret, or before it when searching backward.
        /// </summary>
        public Task<IEnumerable<(string[], int, int, int, int, bool)>> FindMatchesAsync(string search, bool isRegex, bool matchCase, bool wholeWord, bool backward)
        {
            // Search rebuilds the match list from the current text on every call.
            Search(search, isRegex, matchCase, wholeWord);
            _findSelected = -1;
            if (_findMatches.Count > 0)
            {
                var caret = CaretIndex;
                // Forward picks the first match starting at or after the caret, and backward the
                // last one ending at or before it; with none, the search wraps to the first or
                // last match. Example: matches at 2, 10 and 20 with the caret at 12 select 20
                // forward, and 10 backward if that match ends by 12.
                _findSelected = backward
                    ? _findMatches.FindLastIndex(m => m.Offset + m.Length <= caret)
                    : _findMatches.FindIndex(m => m.Offset >= caret);
                if (_findSelected < 0)
                    _findSelected = backward ? _findMatches.Count - 1 : 0;
                // Selecting moves the caret to the match's start.
                Select(_findMatches[_findSelected]);
            }
            var text = Text;
            // The list is built now, so later edits don't change the returned results.
            IEnumerable<(string[], int, int, int, int, bool)> result = _findMatches
                .Select((m, i) => ToTuple(text, m, i == _findSelected))
                .ToList();
            return Task.FromResult(result);
        }

        public Task<(string[], int, int, int, int)> FindNextMatchAsync(string search, bool isRegex, bool matchCase, bool wholeWord)
            => Task.FromResult(FindFrom(search, isRegex, matchCase, wholeWord, false));

        public Task<(string[], int, int, int, int)> FindPreviousMatchAsync(string search, bool isRegex, bool matchCase, bool wholeWord)
            => Task.FromResult(FindFrom(search, isRegex, matchCase, wholeWord, true));

        /// <summary>
        /// Replaces every match of the last search.
        /// </summary>
        public Task ReplaceFindMatchesAsync(string replacement)
        {
            // Matches come in text order and don't overlap, so one pass copying the text between
            // them keeps every offset right; the offsets still fit the text, since any edit clears
            // the list.
            if (_findMatches.Count > 0)
            {
                var text = Text;
                var builder = new System.Text.StringBuilder();
                int last = 0;
                foreach (var m in _findMatches)
                {
                    builder.Append(text, last, m.Offset - last);
                    builder.Append(Replacement(m, replacement));
                    last = m.Offset + m.Length;
                }
                builder.Append(text, last, text.Length - last);
                // This edit clears the match list, so a second replace does nothing until a new
                // search.
                SetTextNoTriggers(builder.ToString());
            }
            return Task.CompletedTask;
        }

        /// <summary>
        /// Replaces the selected match of the last search.
        /// </summary>
        public Task ReplaceFindMatchAsync(string replacement)
        {
            if (_findSelected >= 0 && _findSelected < _findMatches.Count)
            {
                var m = _findMatches[_findSelected];
                var text = Text;
                var with = Replacement(m, replacement);
                // Only the selected match is replaced; the edit clears the matches, and the caret
                // goes after the inserted text.
                SetTextNoTriggers(text.Substring(0, m.Offset) + with + text.Substring(m.Offset + m.Length));
                CaretIndex = m.Offset + with.Length;
            }
            return Task.CompletedTask;
        }

        public Task ClearFindMatchesAsync()
        {
            _findMatches.Clear();
            _findSelected = -1;
            return Task.CompletedTask;
        }

        void Search(string search, bool isRegex, bool matchCase, bool wholeWord)
        {
            _findMatches.Clear();
            _findRegex = null;
            if (string.IsNullOrEmpty(search))
                return;
            // Multiline is added below, so ^ and $ match at each line's start and end.
            var options = matchCase ? RegexOptions.None : RegexOptions.IgnoreCase;
            try
            {
                // Plain text is escaped, so characters such as '.' or '(' match themselves.
                var pattern = isRegex ? search : Regex.Escape(search);
                // A whole word has no letter, digit or underscore right before or after it.
                _findRegex = new Regex(wholeWord ? @"(?<!\w)(?:" + pattern + @")(?!\w)" : pattern, options | RegexOptions.Multiline);
            }
            catch (ArgumentException)
            {
                // A pattern still being typed matches nothing.
                return;
            }
            foreach (Match m in _findRegex.Matches(Text))
            {
                // Empty matches, such as those from "^" or "a*", are skipped because they select
                // and replace nothing.
                if (m.Length == 0)
                    continue;
                _findMatches.Add(new FindMatch { Offset = m.Index, Length = m.Length, Match = m });
            }
        }

        (string[], int, int, int, int) FindFrom(string search, bool isRegex, bool matchCase, bool wholeWord, bool backward)
        {
            Search(search, isRegex, matchCase, wholeWord);
            if (_findMatches.Count == 0)
            {
                _findSelected = -1;
                // No match gives the default tuple: a null array and zero positions.
                return default;
            }
            var selection = _text.Selection;
            var from = CaretIndex;
            // Moves past the match selected now, wrapping around the text's ends.
            if (backward)
            {
                // Backward takes the last match ending before the caret, or ending at it unless it
                // starts where the current selection starts; with none, it wraps to the last
                // match.
                _findSelected = _findMatches.FindLastIndex(m => m.Offset + m.Length < from || (m.Offset + m.Length == from && m.Offset != selection.Start));
                if (_findSelected < 0) _findSelected = _findMatches.Count - 1;
            }
            else
            {
                // Forward takes the first match past the caret, or at the caret when nothing is
                // selected. Because Select leaves the caret at the selected match's start with
                // that match selected, the match is skipped. Example: with matches at 2 and 10 and
                // the one at 10 selected, the search wraps to 2.
                _findSelected = _findMatches.FindIndex(m => m.Offset > from || (m.Offset == from && selection.Length() <= 0));
                if (_findSelected < 0) _findSelected = 0;
            }
            var match = _findMatches[_findSelected];
            Select(match);
            var t = ToTuple(Text, match, true);
            return (t.Item1, t.Item2, t.Item3, t.Item4, t.Item5);
        }

        void Select(FindMatch match)
        {
            // The caret sits at the start of the selected match; the next search goes past it.
            _text.CaretIndex = match.Offset;
            // The range's end is inclusive, hence the - 1.
            _text.Selection = new Range<int>(match.Offset, match.Offset + match.Length - 1);
        }

        /// <summary>
        /// Match.Result expands $1 or ${name} from the match's groups but turns "$$" into one '$';
        /// doubling it first keeps a typed "$$" as two dollar signs. A null replacement counts as
        /// empty.
        /// </summary>
        string Replacement(FindMatch m, string replacement) => m.Match != null ? m.Match.Result((replacement ?? string.Empty).Replace("$$", "$$$$")) : replacement;

        static (string[], int, int, int, int, bool) ToTuple(string text, FindMatch m, bool selected)
        {
            var start = OffsetToPosition(text, m.Offset);
            // The end position is the one just past the match's last character.
            var end = OffsetToPosition(text, m.Offset + m.Length);
            // Group 0 is the whole match, followed by the pattern's own groups.
            var groups = m.Match.Groups.Cast<Group>().Select(g => g.Value).ToArray();
            return (groups, start.Line, start.Column, end.Line, end.Column, selected);
        }

        /// <summary>
        /// Line and column, both from 1, of a text offset.
        /// </summary>
        public static (int Line, int Column) OffsetToPosition(string text, int offset)
        {
            int line = 1, column = 1;
            for (int i = 0; i < offset && i < text.Length; i++)
            {
                if (text[i] == '\n') { line++; column = 1; }
                else column++;
            }
            return (line, column);
        }

        #endregion

        static Task InvokeAsync(Action action)
        {
            var app = Application.Instance;
            // With no Eto application, the action runs at once on the calling thread.
            if (app is null)
            {
                action();
                return Task.CompletedTask;
            }
            var done = new TaskCompletionSource<bool>();
            // Otherwise the action is queued to the UI thread, and the task ends once it has run,
            // carrying any exception it threw.
            app.AsyncInvoke(() =>
            {
                try { action(); done.SetResult(true); }
                catch (Exception ex) { done.SetException(ex); }
            });
            return done.Task;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The popups are separate windows opened by this control, so they are closed along
                // with it.
                CloseCompletions();
                CloseSignatureHelp();
            }
            base.Dispose(disposing);
        }
    }
}
