namespace Ed.Common
{
    /// <summary>
    /// One completion offered by the editor's language service: the text shown and inserted, and
    /// its kind (method, property, keyword...). Names follow the editor's JSON messages.
    /// </summary>
    public class CompletionItem
    {
        public string label { get; set; }
        public string kind { get; set; }
        public string detail { get; set; }
        public string documentation { get; set; }
        /// <summary>
        /// The text inserted when the item is accepted; the label when not set.
        /// </summary>
        public string insertText { get; set; }

        public CompletionItem() { }

        public CompletionItem(string label, string kind)
        {
            this.label = label;
            this.kind = kind;
        }

        public override string ToString() => label;
    }
}
