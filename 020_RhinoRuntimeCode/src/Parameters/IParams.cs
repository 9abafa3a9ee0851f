/*
 * Gets and sets typed values keyed by a code object and parameter id.
 */
namespace Rhino.Runtime.Code.Parameters
{
    public interface IParams : IParamsTemplate
    {
        void Set<TValue>(Code code, string paramId, TValue value);
        TValue Get<TValue>(Code code, string paramId);
    }
}
