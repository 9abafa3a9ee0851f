/*
 * Holds the input and output parameter specs found in code text, with flags telling whether each
 * side was specified at all.
 */
using System.Linq;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution
{
    public sealed class ParamSpecResult : CodeSpecifierResult
    {
        public static ParamSpecResult NotSpecified { get; } = new(
            false, false, Enumerable.Empty<ParamSpec>(), Enumerable.Empty<ParamSpec>()
        );

        public bool IsSpecifyingInputs { get; }
        public bool IsSpecifyingOutputs { get; }

        public ParamSpec[] InputSpecs { get; }
        public ParamSpec[] OutputSpecs { get; }

        public ParamSpecResult(bool foundInputs, bool foundOutputs,
            System.Collections.Generic.IEnumerable<ParamSpec> inputSpecs,
            System.Collections.Generic.IEnumerable<ParamSpec> outputSpecs)
            : base(foundInputs | foundOutputs)
        {
            IsSpecifyingInputs = foundInputs;
            IsSpecifyingOutputs = foundOutputs;
            // The base flag is set when either side was found. Both sequences are copied to
            // arrays, so passing a null sequence throws.
            InputSpecs = inputSpecs.ToArray();
            OutputSpecs = outputSpecs.ToArray();
        }
    }
}
