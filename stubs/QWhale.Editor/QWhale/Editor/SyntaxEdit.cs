// Stands in for QWhale.Editor.SyntaxEdit, the code editor control: a plain control holding the text as lines with read-only flags.
using System;
using System.ComponentModel;
using System.Windows.Forms;
using QWhale.Syntax;

namespace QWhale.Editor
{
    public class SyntaxEdit : Control
    {
        private readonly EditLines lines = new EditLines();

        public SyntaxEdit()
        {
            Braces = new EditBraces();
            Gutter = new EditGutter();
            HyperText = new EditHyperText();
            Outlining = new EditOutlining();
            SyntaxPaint = new EditSyntaxPaint();
            WhiteSpace = new EditWhiteSpace();
            CodeCompletionBox = new EditCodeCompletionBox();
            Selection = new EditSelection();
            Source = new EditSource(lines);
            Scrolling = new EditScrolling();
        }

        public SyntaxEdit(IContainer container) : this()
        {
            if (container != null) container.Add(this);
        }

        /// <summary>
        /// This stub raises neither event: it paints no text, so CustomDraw never fires, and
        /// nothing in it calls OnNeedCodeCompletion, whereas the real editor raises CustomDraw
        /// while it paints and asks for completion as the user types.
        /// </summary>
        public event EventHandler<CodeCompletionArgs> NeedCodeCompletion;
        public event EventHandler<CustomDrawEventArgs> CustomDraw;

        public bool AutoCorrection { get; set; }
        public EditBraces Braces { get; private set; }
        public EditGutter Gutter { get; private set; }
        public EditHyperText HyperText { get; private set; }
        public EditOutlining Outlining { get; private set; }
        public EditSyntaxPaint SyntaxPaint { get; private set; }
        public EditWhiteSpace WhiteSpace { get; private set; }
        public EditCodeCompletionBox CodeCompletionBox { get; private set; }
        public EditSelection Selection { get; private set; }
        public EditSource Source { get; private set; }
        public EditScrolling Scrolling { get; private set; }
        public EditLines Lines { get { return lines; } }
        public ILexer Lexer { get; set; }
        public bool Modified { get; set; }
        public bool AcceptReturns { get; set; }
        public bool AcceptTabs { get; set; }
        public QWhale.Common.EditBorderStyle BorderStyle { get; set; }
        public char[] CodeCompletionChars { get; set; }
        public TextSource.IndentOptions IndentOptions { get; set; }
        public TextSource.NavigateOptions NavigateOptions { get; set; }
        public bool SingleLineMode { get; set; }

        public override string Text
        {
            get { return lines.Text; }
            set
            {
                lines.Text = value;
                Modified = true;
                OnTextChanged(EventArgs.Empty);
            }
        }

        public bool LineIsReadonly(int index)
        {
            return lines.IsReadOnly(index);
        }

        public void SetLineReadonly(int index, bool value)
        {
            lines.SetReadOnly(index, value);
        }

        protected virtual void OnNeedCodeCompletion(CodeCompletionArgs e)
        {
            NeedCodeCompletion?.Invoke(this, e);
        }
    }
}
