/*
 * Single step of an expression: a kind, a text and, for callables, an optional array of argument
 * expressions. Equality needs the same kind, the same text and argument lists that are equal
 * element by element. The hash uses only the kind, so every token of one kind shares a hash.
 */
namespace Rhino.Runtime.Code.Execution;

public readonly struct ExecExpressionToken : IEquatable<ExecExpressionToken>
{
    public static ExecExpressionToken Empty { get; } = new ExecExpressionToken(ExecExpressionTokenKind.Callable, string.Empty);
    public static ExecExpressionToken NewElement(string key) => new ExecExpressionToken(ExecExpressionTokenKind.Element, key);
    public static ExecExpressionToken NewMember(string id) => new ExecExpressionToken(ExecExpressionTokenKind.Member, id);
    public static ExecExpressionToken NewCallable(string id) => new ExecExpressionToken(ExecExpressionTokenKind.Callable, id);
    public static ExecExpressionToken NewCallable(string id, params ExecExpression[] expressions) =>
        new ExecExpressionToken(ExecExpressionTokenKind.Callable, id, expressions);

    readonly ExecExpression[] _expressions;

    public ExecExpressionTokenKind Kind { get; }
    public string Text { get; }

    ExecExpressionToken(ExecExpressionTokenKind kind, string token)
    {
        // Tokens built without arguments get an empty array, so Equals can call SequenceEqual on
        // it.
        _expressions = Array.Empty<ExecExpression>();
        Kind = kind;
        Text = token ?? string.Empty;
    }

    ExecExpressionToken(ExecExpressionTokenKind kind, string token, ExecExpression[] expressions)
    {
        _expressions = expressions;
        Kind = kind;
        Text = token;
    }

    /// <summary>
    /// True when the text equals the slot identity's name; kind and arguments are ignored.
    /// </summary>
    public bool Matches(ExecSlot slot) => Text == slot.Id.Identifier;

    public static bool operator ==(ExecExpressionToken left, ExecExpressionToken right)
            => left.Equals(right);

    public static bool operator !=(ExecExpressionToken left, ExecExpressionToken right)
            => !left.Equals(right);

    public bool Equals(ExecExpressionToken other)
        => Kind == other.Kind
        && Text == other.Text
        && _expressions.SequenceEqual(other._expressions);

    public override bool Equals(object? obj)
        => obj is ExecExpressionToken other ? Equals(other) : false;

    public override int GetHashCode() => Kind.GetHashCode();

    public override string ToString() => Text;
}
