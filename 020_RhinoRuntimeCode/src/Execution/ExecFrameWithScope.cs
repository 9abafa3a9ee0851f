/*
 * Frame that reads its slots from a scope object and evaluates expressions against them. On first
 * use the slots are copied from the scope into a dictionary keyed by each slot's expression.
 * TryEval finds the slot for the first token and hands the remaining tokens to that slot. Frames
 * built only from an exception get a scope with no slots, so their lookups fail.
 */
namespace Rhino.Runtime.Code.Execution;

using System;

public class ExecFrameWithScope : ExecFrame
{
    /// <summary>
    /// Placeholder scope that yields no slots and whose evaluation always fails.
    /// </summary>
    private sealed class EmptyScope : ExecFrameScope
    {
        public override IEnumerable<ExecSlot> GetSlots() => Enumerable.Empty<ExecSlot>();
        public override bool TryEval(ExecExpression expression, out ExecValue result)
        {
            result = null; return false;
        }
    }

    protected readonly ExecFrameScope m_scope;
    protected readonly IDictionary<ExecExpression, ExecSlot> m_slots = new Dictionary<ExecExpression, ExecSlot>();

    public ExecFrameWithScope(
        ContextIdentity context,
        ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
        ExecEvent execEvent, ExecFrameScope scope) : base(context, threadId, frameId, reference, execEvent)
    {
        if (scope is null)
            throw new ArgumentNullException(nameof(scope));
        m_scope = scope;
    }

    public ExecFrameWithScope(ContextIdentity context,
        ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
        ExecException exception) : base(context, threadId, frameId, reference, exception)
    {
        m_scope = new EmptyScope();
    }

    public ExecFrameWithScope(ContextIdentity context,
        ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
        ExecEvent execEvent, ExecException exception) : base(context, threadId, frameId, reference, execEvent, exception)
    {
        m_scope = new EmptyScope();
    }  

    /// <summary>
    /// The new frame shares the same scope object but starts with an empty slot cache, so it
    /// reloads slots from the scope on first use.
    /// </summary>
    public override ExecFrame TriggerAt(ExecEvent execEvent, CodeReference reference)
    {
        return new ExecFrameWithScope(
            ContextId, ThreadId, FrameId, reference, execEvent, m_scope);
    }

    public override IEnumerable<ExecSlot> GetSlots()
    {
        EnsureExecSlots();
        return m_slots.Values.AsEnumerable();
    }

    /// <summary>
    /// Returns false when the previous frame cannot evaluate the same expression, so a value
    /// missing from the earlier frame does not count as modified.
    /// </summary>
    public override bool HasModified(ExecValue value, ExecFrame prevFrame)
        => prevFrame.TryEval(value.Expression, out var prevValue) && !value.Equals(prevValue);

    public override ExecExpression Parse(string expression)
    {
        _ = string.IsNullOrWhiteSpace(expression);
        return ExecExpression.Empty;
    }

    public override bool TryEval(ExecExpression expression, out ExecValue value)
    {
        value = null;
        try
        {
            EnsureExecSlots();
            // For tokens [a, b] with text "ab", the root lookup uses the text "a", and MoveRight
            // passes [b] with text "b" to the slot.
            if (TryGetExprRoot(expression, out var exprRoot))
            {
                if (expression.Tokens.Length == 1)
                {
                    value = exprRoot;
                    return true;
                }
                return exprRoot.TryEval(expression.MoveRight(), out value);
            }
        }
        catch (Exception e)
        {
            // An exception thrown while loading or evaluating is logged and reported as a false
            // result.
            RhinoCode.Logger.Error(
                $"Error eval expression \"{expression}\" to value | {e}"
                );
        }
        return false;
    }

    protected bool TryGetExprRoot(ExecExpression expression, out ExecSlot slot)
    {
        slot = null;
        if (expression.Tokens.Length == 0)
            return false;
        var exprRoot = ExecExpression.FromToken(expression.Tokens[0]);
        // Dictionary keys compare by text only, so this single-token expression matches the slot
        // whose expression text equals the token's text.
        return m_slots.TryGetValue(exprRoot, out slot);
    }

    protected void EnsureExecSlots()
    {
        // The cache counts as loaded once it holds any slot, so a scope that yields none is
        // queried again on every call; later slots with the same expression overwrite earlier
        // ones.
        if (m_slots.Keys.Count > 0)
            return;
        foreach (var slot in m_scope.GetSlots())
            m_slots[slot.Expression] = slot;
    }
}
