// Stands in for QWhale.Syntax.CodeCompletionArgs, the arguments of the editor's NeedCodeCompletion event.
using System;

namespace QWhale.Syntax
{
    public class CodeCompletionArgs : EventArgs
    {
    }
}
