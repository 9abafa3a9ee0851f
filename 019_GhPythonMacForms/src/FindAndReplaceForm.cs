/*
 * Runs find and replace over an editor's text from an Eto window, with a view model that holds the
 * search options and results and reaches the editor only through six delegates handed to it.
 * Control events push values into the view model, and its PropertyChanged events flow back through
 * one handler that refreshes the hit count, the Replace button state and the text box heights.
 * Typing a search, or changing match case, whole word or text/regex mode, re-runs the whole-text
 * search. Find asks the editor for the next or previous match, and Replace either replaces
 * everything or the selected match and then searches again. Closing the window clears the editor's
 * highlights.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using Eto.Drawing;
using Eto.Forms;
using Ed.Eto;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.ComponentModel;

namespace GhPython.MacForms
{
    public class FindAndReplaceForm : Form
    {
        private TextArea findText;
        private Button findBtn;
        private Label hitsLbl;
        private TextArea replaceText;
        private Button replaceBtn;
        private CheckBox replaceAllChk;
        private RadioButtonList directionRadioButtonList;
        private CheckBox matchWholeWordChk;
        private CheckBox matchCaseChk;
        private CheckBox multilineChk;
        private RadioButtonList useRadioButtonList;

        /// <summary>
        /// Yields null if DataContext is not a FindAndReplaceViewModel, so the constructor must
        /// assign DataContext before any control reads from Vm.
        /// </summary>
        private FindAndReplaceViewModel Vm => DataContext as FindAndReplaceViewModel;

        /// <summary>
        /// A find and replace window over the text of an editor: typing the search finds every
        /// match, Find selects the next (or previous) one, Replace replaces the selected match or,
        /// with Replace All, every match.
        /// </summary>
        public FindAndReplaceForm(EdEditor editor)
        {
            Title = "Find and Replace";
            Resizable = true;
            // This must come before the controls are built, because the two radio lists read their
            // starting index from Vm. A ButtonHeight of 24 gives text boxes 24 high on one line
            // and 48 when Multiline is on.
            DataContext = new FindAndReplaceViewModel(
                editor.FindMatchesAsync,
                editor.FindNextMatchAsync,
                editor.FindPreviousMatchAsync,
                editor.ReplaceFindMatchesAsync,
                editor.ReplaceFindMatchAsync,
                editor.ClearFindMatchesAsync)
            { ButtonHeight = 24 };

            findText = new TextArea { ID = "findText", AcceptsReturn = false, Wrap = false };
            findBtn = new Button { ID = "findBtn", Text = "Find" };
            hitsLbl = new Label { ID = "hitsLbl" };
            replaceText = new TextArea { ID = "replaceText", AcceptsReturn = false, Wrap = false };
            replaceBtn = new Button { ID = "replaceBtn", Text = "Replace", Enabled = false };
            replaceAllChk = new CheckBox { ID = "replaceAllChk", Text = "Replace all" };
            // The item order matters: index 0 is Previous and index 1 is Next, which matches the
            // view model treating SearchDirection == 1 as ascending. Its default of 1 preselects
            // Next.
            directionRadioButtonList = new RadioButtonList { ID = "directionRadioButtonList", Items = { "Previous", "Next" }, SelectedIndex = Vm.SearchDirection };
            matchWholeWordChk = new CheckBox { ID = "matchWholeWordChk", Text = "Match whole word" };
            matchCaseChk = new CheckBox { ID = "matchCaseChk", Text = "Match case" };
            multilineChk = new CheckBox { ID = "multilineChk", Text = "Multiline" };
            // Index 0 searches plain text and index 1 regular expressions. The view model's field
            // starts at 0, so Text is preselected.
            useRadioButtonList = new RadioButtonList { ID = "useRadioButtonList", Items = { "Text", "Regular expression" }, SelectedIndex = Vm.TextOrRegex };

            // SearchText is set before the search so the search uses the new text. A null Text
            // becomes "", and the search then runs with empty text, for which MatchCountText shows
            // nothing.
            findText.TextChanged += async (s, e) =>
            {
                Vm.SearchText = findText.Text ?? "";
                await Vm.FindInAllAsync();
            };
            replaceText.TextChanged += (s, e) => Vm.ReplacementText = replaceText.Text ?? "";
            findBtn.Click += async (s, e) => await Vm.FindNextOrPreviousMatch();
            replaceBtn.Click += async (s, e) => await Vm.ReplaceAsync();
            // Checked is a nullable bool, so comparing with true turns an indeterminate state into
            // false.
            replaceAllChk.CheckedChanged += (s, e) => Vm.ReplaceAll = replaceAllChk.Checked == true;
            // SearchDirection is a plain property and starts no search. The new direction takes
            // effect at the next Find and the next whole-text search.
            directionRadioButtonList.SelectedIndexChanged += (s, e) => Vm.SearchDirection = directionRadioButtonList.SelectedIndex;
            matchWholeWordChk.CheckedChanged += (s, e) => Vm.MatchWholeWord = matchWholeWordChk.Checked == true;
            matchCaseChk.CheckedChanged += (s, e) => Vm.MatchCase = matchCaseChk.Checked == true;
            multilineChk.CheckedChanged += (s, e) => Vm.Multiline = multilineChk.Checked == true;
            useRadioButtonList.SelectedIndexChanged += (s, e) => Vm.TextOrRegex = useRadioButtonList.SelectedIndex;

            // The handler ignores which property changed and refreshes all three values each time.
            // Because of this, one FindInAllAsync, which raises three events, refreshes the
            // controls three times.
            Vm.PropertyChanged += (s, e) =>
            {
                hitsLbl.Text = Vm.MatchCountText;
                replaceBtn.Enabled = Vm.MatchesExistAndSearchTextNotEqualReplacementText;
                findText.Height = replaceText.Height = Vm.TextControlHeight;
            };
            // This sets the starting heights, since no PropertyChanged has been raised yet.
            findText.Height = replaceText.Height = Vm.TextControlHeight;

            // The text areas sit in cells marked to scale, so their column takes the extra width
            // as the window resizes. The options row leaves its first cell empty so the options
            // line up under the text boxes.
            Content = new TableLayout
            {
                Padding = 8,
                Spacing = new Size(6, 6),
                Rows =
                {
                    new TableRow(new Label { Text = "Find" }, new TableCell(findText, true), findBtn, hitsLbl),
                    new TableRow(new Label { Text = "Replace" }, new TableCell(replaceText, true), replaceBtn, replaceAllChk),
                    new TableRow(null, new StackLayout
                    {
                        Orientation = Orientation.Horizontal,
                        Spacing = 6,
                        Items = { directionRadioButtonList, useRadioButtonList, matchCaseChk, matchWholeWordChk, multilineChk }
                    }),
                    null
                }
            };

            // Leaving the window takes the match highlights away from the editor.
            Closed += (s, e) => Vm.ClearAllHits();
        }
    }

    /// <summary>
    /// Keeps the find/replace state and tells the form about changes through
    /// INotifyPropertyChanged. It never touches the editor except through the delegates passed in.
    /// </summary>
    internal class FindAndReplaceViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Called as (text, regex, matchCase, wholeWord, descending). The bool in each result's
        /// sixth item marks the entry that FindInAllAsync selects.
        /// </summary>
        private readonly Func<string, bool, bool, bool, bool, Task<IEnumerable<(string[], int, int, int, int, bool)>>> findMatches;
        /// <summary>
        /// Called as (text, regex, matchCase, wholeWord). Its result becomes SelectedMatch.
        /// </summary>
        private readonly Func<string, bool, bool, bool, Task<(string[], int, int, int, int)>> findNextMatch;
        private readonly Func<string, bool, bool, bool, Task<(string[], int, int, int, int)>> findPreviousMatch;
        /// <summary>
        /// Each of the two replace delegates takes the replacement text.
        /// </summary>
        private readonly Func<string, Task> replaceFindMatches;
        private readonly Func<string, Task> replaceFindMatch;
        private readonly Func<Task> clearFindMatches;

        private int textOrRegex;
        private bool matchCase;
        private bool matchWholeWord;
        private bool multiline;

        /// <summary>
        /// Stays null until the first FindInAllAsync. MatchCount reads null as zero matches.
        /// </summary>
        private List<(string[], int, int, int, int, bool)> matches;

        public string SearchText { get; set; } = "";

        private string replacementText = "";
        public int SearchDirection { get; set; } = 1;

        private readonly string hitStr = "hit";
        private readonly string hitsStr = "hits";
        private readonly Tuple<int, string> unselectedHit = Tuple.Create(-1, "");

        public FindAndReplaceViewModel(
            Func<string, bool, bool, bool, bool, Task<IEnumerable<(string[], int, int, int, int, bool)>>> findMatches,
            Func<string, bool, bool, bool, Task<(string[], int, int, int, int)>> findNextMatch,
            Func<string, bool, bool, bool, Task<(string[], int, int, int, int)>> findPreviousMatch,
            Func<string, Task> replaceFindMatches,
            Func<string, Task> replaceFindMatch,
            Func<Task> clearFindMatches)
        {
            this.findMatches = findMatches;
            this.findNextMatch = findNextMatch;
            this.findPreviousMatch = findPreviousMatch;
            this.replaceFindMatches = replaceFindMatches;
            this.replaceFindMatch = replaceFindMatch;
            this.clearFindMatches = clearFindMatches;
        }

        public bool SearchTextExists => !string.IsNullOrEmpty(SearchText);
        public string ReplacementText
        {
            get => replacementText;
            set
            {
                // Notifies only on a real change, and raises the combined property because the
                // Replace button's enabled state depends on the replacement text.
                if (!replacementText.Equals(value))
                {
                    replacementText = value;
                    RaisePropertyChanged(() => MatchesExistAndSearchTextNotEqualReplacementText);
                }
            }
        }
        public bool ReplaceAll { get; set; }

        private bool SearchAscending => SearchDirection == 1;
        public int TextOrRegex
        {
            get => textOrRegex;
            set
            {
                if (textOrRegex != value)
                {
                    textOrRegex = value;
                    RaisePropertyChanged(() => SearchWithoutRegex);
                    // The search is not awaited, so the setter returns before it finishes. The
                    // search raises its own notifications when it completes.
                    _ = FindInAllAsync();
                }
            }
        }
        /// <summary>
        /// Any value other than 1 searches as plain text.
        /// </summary>
        private bool SearchWithRegex => TextOrRegex == 1;
        public bool SearchWithoutRegex => TextOrRegex == 0;
        public bool MatchCase
        {
            get => matchCase;
            set
            {
                if (matchCase != value)
                {
                    matchCase = value;
                    RaisePropertyChanged(() => MatchCase);
                    _ = FindInAllAsync();
                }
            }
        }
        public bool MatchWholeWord
        {
            get => matchWholeWord;
            set
            {
                if (matchWholeWord != value)
                {
                    matchWholeWord = value;
                    RaisePropertyChanged(() => MatchWholeWord);
                    _ = FindInAllAsync();
                }
            }
        }

        public bool Multiline
        {
            get => multiline;
            set
            {
                if (multiline != value)
                {
                    multiline = value;
                    // Changes only the text box heights. Multiline is not passed to any search
                    // delegate, so it starts no search.
                    RaisePropertyChanged(() => TextControlHeight);
                }
            }
        }
        public int ButtonHeight { get; set; }
        public int TextControlHeight => Multiline ? ButtonHeight * 2 : ButtonHeight;
        public int MatchCount => matches?.Count ?? 0;
        /// <summary>
        /// For example, 1 match gives "1 hit", while 0 or 3 matches give "0 hits" or "3 hits". An
        /// empty search text gives "".
        /// </summary>
        public string MatchCountText => !string.IsNullOrEmpty(SearchText) ? $"{MatchCount} {(MatchCount == 1 ? hitStr : hitsStr)}" : "";

        /// <summary>
        /// The clear task is not awaited. Emptying the list makes MatchCount 0, but no
        /// PropertyChanged is raised here.
        /// </summary>
        public void ClearAllHits()
        {
            clearFindMatches?.Invoke();
            matches?.Clear();
        }

        public async Task FindInAllAsync()
        {
            // Replaces the whole match list each time. The last argument asks for descending order
            // when the direction is Previous.
            matches = (await findMatches(SearchText, SearchWithRegex, MatchCase, MatchWholeWord, !SearchAscending)).ToList();
            if (MatchesExist)
            {
                // When no entry has its sixth item set, FirstOrDefault returns the default tuple
                // (null, 0, 0, 0, 0, false).
                var first = matches.FirstOrDefault((m) => m.Item6);
                var (s, a, b, c, d, e) = first;

                // This test tells the default tuple apart from a real match. With no flagged
                // entry, SelectedMatch keeps its earlier value.
                if (s != null || a != 0 || b != 0 || c != 0 || d != 0 || e)
                    SelectedMatch = (first.Item1, first.Item2, first.Item3, first.Item4, first.Item5);
            }
            RaisePropertyChanged(() => MatchCountText);
            RaisePropertyChanged(() => MatchesExist);
            RaisePropertyChanged(() => MatchesExistAndSearchTextNotEqualReplacementText);
        }

        public bool MatchesExist => MatchCount > 0;
        /// <summary>
        /// Uses case-sensitive Equals, so searching "foo" with replacement "foo" disables Replace,
        /// while "Foo" does not.
        /// </summary>
        public bool MatchesExistAndSearchTextNotEqualReplacementText => MatchesExist && !SearchText.Equals(ReplacementText);

        public async Task FindNextOrPreviousMatch()
        {
            // The direction chooses which editor delegate runs, and its result becomes the current
            // selection.
            SelectedMatch =
                SearchAscending
                    ? await findNextMatch(SearchText, SearchWithRegex, MatchCase, MatchWholeWord)
                    : await findPreviousMatch(SearchText, SearchWithRegex, MatchCase, MatchWholeWord);
        }

        private (string[], int, int, int, int) SelectedMatch { get; set; }
        /// <summary>
        /// A value tuple always matches this pattern, so the real test is whether any field differs
        /// from its default of (null, 0, 0, 0, 0).
        /// </summary>
        private bool AMatchIsSelected => SelectedMatch is (var s, var a, var b, var c, var d) && (s != null || a != 0 || b != 0 || c != 0 || d != 0);

        public async Task ReplaceAsync()
        {
            if (ReplaceAll)
            {
                // After replacing, searching again refreshes the match list and the count.
                await replaceFindMatches(replacementText);
                await FindInAllAsync();
            }
            else
            {
                // With nothing selected, the first click only moves to a match and a second click
                // replaces it. After a replacement, the new search may select the next flagged
                // match.
                if (AMatchIsSelected)
                {
                    await replaceFindMatch(replacementText);
                    await FindInAllAsync();
                }
                else
                    await FindNextOrPreviousMatch();
            }
        }

        #region Boilerplate

        /// <summary>
        /// Extracts the name of the property from an <see cref="Expression"/>.
        /// </summary>
        /// <exception cref="ArgumentNullException">The argument is null.</exception>
        /// <exception cref="ArgumentException">The argument is not a valid property expression.</exception>
        /// <param name="propertyExpression">The expression containing the property. Must be in the format "() => Property" or "() => Object.Property"</param>
        /// <returns>The name of the property without the containing object.</returns>
        internal static string ExtractPropertyName<T>(Expression<Func<T>> propertyExpression)
        {
            if (propertyExpression == null)
                throw new ArgumentNullException("propertyExpression");

            var memberExpression = propertyExpression.Body as MemberExpression;

            if (memberExpression == null)
                throw new ArgumentException("The expression is not a member access expression.", "propertyExpression");

            var property = memberExpression.Member as PropertyInfo;

            if (property == null)
                throw new ArgumentException("The member access expression does not access a property.", "propertyExpression");

            // Passing true includes non-public getters in the check.
            if (property.GetGetMethod(true).IsStatic)
                throw new ArgumentException("The referenced property is a static property.", "propertyExpression");

            // Returns only the member name, so () => MatchCase gives "MatchCase".
            return memberExpression.Member.Name;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises the <see cref="PropertyChanged"/> event for the property provided using a lambda expression. This way, the property name can be refactored without having to correct it here.
        /// </summary>
        /// <example>RaisePropertyChanged(() => Name);</example>
        /// <typeparam name="T">Type of the property.</typeparam>
        /// <param name="propertyExpression">Expression returning the property that changed</param>
        protected void RaisePropertyChanged<T>(Expression<Func<T>> propertyExpression)
        {
            string propertyName = ExtractPropertyName(propertyExpression);
            RaisePropertyChanged(propertyName);
        }

        /// <summary>
        /// Raises the <see cref="PropertyChanged"/> event for the property provided.
        /// </summary>
        /// <param name="propertyName"> Name of the property</param>
        protected virtual void RaisePropertyChanged(string propertyName)
        {
            // With no subscribers, nothing is raised.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion Boilerplate
    }
}
