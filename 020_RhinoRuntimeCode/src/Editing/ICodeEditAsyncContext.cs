/*
 * Asynchronous position and selection queries, implemented by CodeEditAsyncContext.
 */
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Editing
{
    public interface ICodeEditAsyncContext
    {
        Task<Text.TextPosition> GetPositionAsync();
        Task<string> GetSelectedAsync();
    }
}
