/*
 * Immutable chain of tokens paired with its text, used as a key to look up values and walk into
 * them. Each Eval* method copies the token array into a new one with one more token at the end,
 * and appends that token's text to the string with no separator. The string therefore stays the
 * concatenation of the token texts, which MoveRight and MoveLeft rely on when they trim one token
 * off either end. Equality and hashing use only the string, so token kinds and argument
 * expressions do not affect matching.
 */
namespace Rhino.Runtime.Code.Execution;

public readonly struct ExecExpression : IEquatable<ExecExpression>, IEnumerable<ExecExpressionToken>
{
    /// <summary>
    /// Shared expression with no tokens and an empty string; MoveRight and MoveLeft return it once
    /// one or no token would remain.
    /// </summary>
    public static ExecExpression Empty { get; } = new ExecExpression(Array.Empty<ExecExpressionToken>(), string.Empty);

    public static ExecExpression FromMember(string id)
        => new ExecExpression(new[] { ExecExpressionToken.NewMember(id) }, id);

    public static ExecExpression FromToken(ExecExpressionToken token)
        => new ExecExpression(new[] { token }, token.Text);

    public ExecExpressionToken[] Tokens { get; }
    public string ExpressionString { get; }

    ExecExpression(ExecExpressionToken[] tokens, string expression)
    {
        ExpressionString = string.Empty;
        Tokens = tokens;
        ExpressionString = expression;
    }

    /// <summary>
    /// Appends an element token, so an expression "items" with key "0" becomes two tokens with the
    /// string "items0".
    /// </summary>
    public ExecExpression EvalGetKey(string key)
    {
        var extendedTokens = new ExecExpressionToken[Tokens.Length + 1];
        Array.Copy(Tokens, extendedTokens, Tokens.Length);
        extendedTokens[Tokens.Length] = ExecExpressionToken.NewElement(key);
        return new ExecExpression(extendedTokens, this.ExpressionString + key);
    }

    public ExecExpression EvalGet(string id)
    {
        var extendedTokens = new ExecExpressionToken[Tokens.Length + 1];
        Array.Copy(Tokens, extendedTokens, Tokens.Length);
        extendedTokens[Tokens.Length] = ExecExpressionToken.NewMember(id);
        return new ExecExpression(extendedTokens, ExpressionString + id);
    }

    public ExecExpression EvalInvoke(string id)
    {
        var extendedTokens = new ExecExpressionToken[Tokens.Length + 1];
        Array.Copy(Tokens, extendedTokens, Tokens.Length);
        extendedTokens[Tokens.Length] = ExecExpressionToken.NewCallable(id);
        return new ExecExpression(extendedTokens, ExpressionString + id);
    }

    /// <summary>
    /// Works like the overload above, but the callable token also carries the argument expressions;
    /// only id goes into the string, so the arguments play no part in equality.
    /// </summary>
    public ExecExpression EvalInvoke(string id, params ExecExpression[] expressions)
    {
        var extendedTokens = new ExecExpressionToken[Tokens.Length + 1];
        Array.Copy(Tokens, extendedTokens, Tokens.Length);
        extendedTokens[Tokens.Length] = ExecExpressionToken.NewCallable(id, expressions);
        return new ExecExpression(extendedTokens, ExpressionString + id);
    }

    /// <summary>
    /// Drops the first token and cuts that token's text from the front of the string, so [a, bc]
    /// with "abc" becomes [bc] with "bc"; the string must start with the first token's text.
    /// </summary>
    public ExecExpression MoveRight()
    {
        if (Tokens.Length <= 1)
            return Empty;
        int newLength = Tokens.Length - 1;
        var firstToken = Tokens[0];
        var resultingTokens = new ExecExpressionToken[newLength];
        Array.Copy(Tokens, 1, resultingTokens, 0, newLength);
        return new ExecExpression(resultingTokens, ExpressionString.Substring(firstToken.Text.Length));
    }

    /// <summary>
    /// Mirror of MoveRight: drops the last token and trims its text length from the end, so [a, bc]
    /// with "abc" becomes [a] with "a".
    /// </summary>
    public ExecExpression MoveLeft()
    {
        if (Tokens.Length <= 1)
            return Empty;
        int newLength = Tokens.Length - 1;
        var lastToken = Tokens[newLength];
        var resultingTokens = new ExecExpressionToken[newLength];
        Array.Copy(Tokens, 0, resultingTokens, 0, newLength);
        return new ExecExpression(resultingTokens, ExpressionString.Substring(0, ExpressionString.Length - lastToken.Text.Length));
    }

    public static ExecExpression operator +(ExecExpression left, ExecExpression right)
    {
        var tokens = new ExecExpressionToken[left.Tokens.Length + right.Tokens.Length];
        Array.Copy(left.Tokens, tokens, left.Tokens.Length);
        Array.Copy(right.Tokens, 0, tokens, left.Tokens.Length, right.Tokens.Length);
        return new ExecExpression(tokens, left.ExpressionString + right.ExpressionString);
    }

    public static bool operator ==(ExecExpression left, ExecExpression right) => left.Equals(right);

    public static bool operator !=(ExecExpression left, ExecExpression right) => !left.Equals(right);

    /// <summary>
    /// Ordinal comparison of the strings only, so two expressions with equal text but different
    /// token kinds are equal.
    /// </summary>
    public bool Equals(ExecExpression other)
        => ExpressionString.Equals(other.ExpressionString);

    public override bool Equals(object? obj)
        => obj is ExecExpression other ? Equals(other) : false;

    public override int GetHashCode()
        => ExpressionString.GetHashCode();

    public override string ToString()
        => ExpressionString;

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        => GetEnumerator();

    public IEnumerator<ExecExpressionToken> GetEnumerator()
    { foreach (var token in Tokens) yield return token; }
}
