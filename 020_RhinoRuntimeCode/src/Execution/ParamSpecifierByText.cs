/*
 * Base for text-scanning parameter specifiers: defaults their result to
 * ParamSpecResult.NotSpecified and optionally passes a line limit to the base.
 */
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution
{
    public abstract class ParamSpecifierByText : CodeSpecifierByText<ParamSpecResult>
    {
        #region Ctor

        protected ParamSpecifierByText() : base(ParamSpecResult.NotSpecified)
        {
        }

        protected ParamSpecifierByText(int maxLines) : base(ParamSpecResult.NotSpecified, maxLines)
        { 
        }

        #endregion
    }
}
