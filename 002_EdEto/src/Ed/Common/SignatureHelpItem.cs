using System.Collections.Generic;

namespace Ed.Common
{
    /// <summary>
    /// One signature (overload) of a called method: its label, e.g. "Max(int a, int b)", its
    /// description, and its parameters.
    /// </summary>
    public class SignatureHelpItem
    {
        public string label { get; set; }
        public string description { get; set; }
        public List<SignatureHelpParameter> parameters { get; set; } = new List<SignatureHelpParameter>();

        public SignatureHelpItem() { }

        public SignatureHelpItem(string label, string description, IEnumerable<SignatureHelpParameter> parameters)
        {
            this.label = label;
            this.description = description;
            if (parameters != null)
                this.parameters.AddRange(parameters);
        }

        public override string ToString() => label;
    }
}
