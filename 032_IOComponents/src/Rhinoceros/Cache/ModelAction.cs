/*
 * Wraps an optional model action type (Purge, Pull, Push, Bake, or the True/False switches) as a
 * Grasshopper model value. The type is stored in a small serializable struct. Shared static
 * instances exist for each named type. Cast turns enum values, raw attributes, booleans, integers
 * and strings into instances, and CastTo converts back to the enum, a boolean or an integer.
 * Serialisation passes the struct to the base class's WriteValue/ReadValue helpers.
 */
using System;
using Rhino;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using GH_IO;
using GH_IO.Serialization;

namespace IOComponents.Rhinoceros.Cache
{
  /// <summary>
  /// Defines an action performed on Rhino model content.
  /// </summary>
  [TypeName("Model Action")]
  [TypeDescription("An action on the model")]
  public class ModelAction : ModelValue
  {
    #region Nested types

    /// <summary>
    /// The actions that can be requested in a model.
    /// </summary>
    public enum Type
    {
      /// <summary>
      /// False and True use int.MinValue and int.MaxValue, outside the -1..2 range of the concrete
      /// actions, so an integer 0 casts to Pull rather than False.
      /// </summary>
      False = int.MinValue,
      Purge = -1,
      Pull = 0,
      Push = 1,
      Bake = 2,
      True = int.MaxValue
    }

    #endregion

    #region Statics

    /// <summary>
    /// A default action value.
    /// </summary>
    public static readonly ModelAction Default = new ModelAction();

    /// <summary>
    /// A static action value for <see cref="Type.False"/>.
    /// </summary>
    public static readonly ModelAction False = new ModelAction(new Attributes() {Type = Type.False});

    /// <summary>
    /// A static action value for <see cref="Type.True"/>.
    /// </summary>
    public static readonly ModelAction True = new ModelAction(new Attributes {Type = Type.True});

    /// <summary>
    /// A static action value for <see cref="Type.Purge"/>.
    /// </summary>
    public static readonly ModelAction Purge = new ModelAction(new Attributes { Type = Type.Purge});

    /// <summary>
    /// A static action value for <see cref="Type.Pull"/>.
    /// </summary>
    public static readonly ModelAction Pull = new ModelAction(new Attributes {Type = Type.Pull});

    /// <summary>
    /// A static action value for <see cref="Type.Push"/>.
    /// </summary>
    public static readonly ModelAction Push = new ModelAction(new Attributes {Type = Type.Push});

    /// <summary>
    /// A static action value for <see cref="Type.Bake"/>.
    /// </summary>
    public static readonly ModelAction Bake = new ModelAction(new Attributes {Type = Type.Bake});

    #endregion

    #region Fields

    /// <summary>
    /// A struct, so a default instance has a null Type, which displays as "Default" and makes
    /// CastTo fall through to the base conversion.
    /// </summary>
    private Attributes _Attributes;

    #endregion

    #region Constructors

    /// <summary>
    /// Leaves the type null; the Default static is built this way.
    /// </summary>
    public ModelAction()
    {
    }

    private ModelAction(Attributes attributes)
    {
      _Attributes = attributes;
    }

    #endregion

    #region ModelValue

    /// <summary>
    /// For example, Push shows as "Push" and a null type as "Default".
    /// </summary>
    public override string DisplayName => _Attributes.ToString();

    #endregion

    #region Script access

    protected internal override object ScriptVariable()
    {
      return this;
    }

    #endregion

    #region Cast methods

    public static new ModelAction Cast(object source)
    {
      switch (source)
      {
        // Enum values outside the six named members, such as (Type)5 from an integer, reach the
        // return null below.
        case ModelAction.Type value:
          switch (value)
          {
            case Type.False: return False;
            case Type.True: return True;
            case Type.Purge: return Purge;
            case Type.Pull: return Pull;
            case Type.Push: return Push;
            case Type.Bake: return Bake;
          }
          return null;
        // Raw attributes produce a new instance instead of one of the shared statics.
        case Attributes attributes: return new ModelAction(attributes);
        // A boolean maps to the True/False switches, not to Push/Pull.
        case GH_Boolean _bool: return Cast(_bool.Value ? Type.True : Type.False);
        // Integer 1 gives Push and -1 gives Purge; an unnamed value such as 7 ends as null through
        // the enum case.
        case GH_Integer integer: return Cast((Type) integer.Value);
        // The parse is case-sensitive and also accepts numeric text, so "2" yields Bake and "bake"
        // yields null.
        case GH_String _string: return Enum.TryParse(_string.Value, out Type type) ? Cast(type) : null;
      }

      return null;
    }

    public override bool CastTo<T>(out T target)
    {
      // Only a set type converts here; a default action goes straight to the base conversion.
      if (_Attributes.Type is Type type)
      {
        if (typeof(T).IsAssignableFrom(typeof(Type)))
        {
          target = (T) (object) type;
          return true;
        }

        if (typeof(T).IsAssignableFrom(typeof(GH_Boolean)))
        {
          // True for Purge, Push, Bake and True; false only for False and Pull.
          target = (T) (object) new GH_Boolean(type != Type.False && type != Type.Pull);
          return true;
        }

        if (typeof(T).IsAssignableFrom(typeof(GH_Integer)))
        {
          // Uses the enum's underlying value, so Purge gives -1 and True gives int.MaxValue, which
          // Cast maps back to the same action.
          target = (T) (object) new GH_Integer((int) type);
          return true;
        }
      }

      return base.CastTo(out target);
    }

    #endregion

    #region Serialisation

    protected internal override bool Write(GH_IWriter writer)
    {
      return WriteValue(writer, ref _Attributes);
    }

    protected internal override bool Read(GH_IReader reader)
    {
      return ReadValue(reader, out _Attributes);
    }

    #endregion

    #region Nested types

    /// <summary>
    /// Holds the nullable action type and reads and writes it under the single key "Type"; Read and
    /// Write must keep that key identical.
    /// </summary>
    private struct Attributes : GH_ISerializable
    {
      public Type? Type;

      public override string ToString()
      {
        return (this.Type?.ToString()) ?? "Default";
      }

      bool GH_ISerializable.Read(GH_IReader reader)
      {
        ModelData.Read(reader, "Type", out this.Type);
        return true;
      }

      bool GH_ISerializable.Write(GH_IWriter writer)
      {
        ModelData.Write(writer, "Type", ref this.Type);
        return true;
      }
    }

    #endregion
  }
}
