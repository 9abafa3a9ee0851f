namespace Ed.Common
{
    /// <summary>
    /// One parameter of a signature: its label, e.g. "int count", and its documentation.
    /// </summary>
    public class SignatureHelpParameter
    {
        public string label { get; set; }
        public string documentation { get; set; }

        public SignatureHelpParameter() { }

        public SignatureHelpParameter(string label, string documentation)
        {
            this.label = label;
            this.documentation = documentation;
        }
    }
}
