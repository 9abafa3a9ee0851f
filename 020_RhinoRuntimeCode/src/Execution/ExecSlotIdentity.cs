/*
 * Identity of a slot, made of its kind, access, type name and name. Equality compares all four,
 * while the hash uses only the type name, so slots of one type share a hash.
 */
namespace Rhino.Runtime.Code.Execution;

using System;

public class ExecSlotIdentity : IEquatable<ExecSlotIdentity>
{
    /// <summary>
    /// Type read by GetTypeRepr; only the public constructors set it from an argument.
    /// </summary>
    protected Type m_slotType;

    public ExecSlotKind Kind { get; }
    public ExecSlotAccess Access { get; }
    public string TypeIdentifier { get; }
    public string Identifier { get; }

    /// <summary>
    /// Takes the type name as given and leaves the stored type as object, so GetTypeRepr reports
    /// object unless a subclass overrides it.
    /// </summary>
    protected ExecSlotIdentity(ExecSlotKind kind, ExecSlotAccess access, string typeId, string id) 
    {
        if (string.IsNullOrEmpty(id)) 
            throw new ArgumentNullException(nameof(id));

        if (string.IsNullOrEmpty(typeId))
            throw new ArgumentNullException(nameof(typeId));

        m_slotType = typeof(object);

        Kind = kind;
        Access = access;
        TypeIdentifier = typeId;
        Identifier = id;
    }

    public ExecSlotIdentity(ExecSlotKind kind, ExecSlotAccess access, Type type, string id)
    {
        if (string.IsNullOrEmpty(id))
            throw new ArgumentNullException(nameof(id));

        m_slotType = type;
        
        Kind = kind;
        Access = access;
        // Built with full: true, so this stored name may differ from GetTypeRepr(false).
        TypeIdentifier = ExecValue.GetTypeIdentifier(m_slotType, full: true);
        Identifier = id;
    }

    public ExecSlotIdentity(ExecSlotKind kind, ExecSlotAccess access, string id)
        : this(kind, access, typeof(object), id) { }

    public virtual string GetTypeRepr(bool full)
        => ExecValue.GetTypeIdentifier(m_slotType, full);

    public static bool operator !=(ExecSlotIdentity left, ExecSlotIdentity right) => !(left == right);

    /// <summary>
    /// Handles a null left side: two nulls are equal, and null against a non-null value is not.
    /// </summary>
    public static bool operator ==(ExecSlotIdentity left, ExecSlotIdentity right)
    {
        if (left is null)
            return right is null;
        return left.Equals(right);
    }

    public virtual bool Equals(ExecSlotIdentity other)
    {
        if (other is null)
            return false;
        return Kind == other.Kind
            && Access == other.Access
            && TypeIdentifier == other.TypeIdentifier
            && Identifier == other.Identifier;
    }

    public override bool Equals(object obj)
    {
        if (obj is null)
            return false;
        if (ReferenceEquals(this, obj))
            return true;
        return Equals(obj as ExecSlotIdentity);
    }

    public override int GetHashCode() => TypeIdentifier.GetHashCode();
}
