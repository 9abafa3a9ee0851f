/*
 * Provides Mono.Cecil extension methods that select the public parts of a module or type and build
 * short signature texts for them. The selectors filter the Cecil collections lazily. The GetRepr
 * overloads build their strings from Cecil's simple type names rather than full names.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Mono.Cecil;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Reads the public surface of an assembly for editor libraries: its exported types and
  /// members, and the text each is shown with.
  /// </summary>
  public static class CecilExtensions
  {
    public static IEnumerable<TypeDefinition> GetExportedTypes(this ModuleDefinition module)
      => module.Types.Where(t => t.IsPublic);

    public static IEnumerable<TypeDefinition> GetExportedTypesUnder(this ModuleDefinition module, string nameSpace)
      => module.GetExportedTypes().Where(t => t.Namespace == nameSpace);

    public static bool TryGetNamespace(this TypeDefinition type, out string nameSpace)
    {
      nameSpace = type.Namespace;
      return !string.IsNullOrEmpty(nameSpace);
    }

    public static bool TryGetName(this TypeDefinition type, out string name)
    {
      // A nested type's full name uses a slash, as in Outer/Inner, and the slash is replaced to
      // give Outer.Inner.
      name = type.FullName?.Replace('/', '.');
      return !string.IsNullOrEmpty(name);
    }

    public static IEnumerable<MethodDefinition> GetExportedCtors(this TypeDefinition type)
      => type.Methods.Where(m => m.IsConstructor && !m.IsStatic && m.IsPublic);

    public static IEnumerable<MethodDefinition> GetExportedMethods(this TypeDefinition type)
      => type.Methods.Where(m => m.IsPublic && !m.IsConstructor && !m.IsSpecialName);

    public static IEnumerable<FieldDefinition> GetExportedFields(this TypeDefinition type)
      => type.Fields.Where(f => f.IsPublic && !f.IsSpecialName && !(type.IsEnum && f.IsLiteral));

    /// <summary>
    /// A property counts when either accessor is public, so one with a public getter and a private
    /// setter is included.
    /// </summary>
    public static IEnumerable<PropertyDefinition> GetExportedProps(this TypeDefinition type)
      => type.Properties.Where(p => (p.GetMethod?.IsPublic ?? false) || (p.SetMethod?.IsPublic ?? false));

    /// <summary>
    /// Only the add accessor decides whether an event is included.
    /// </summary>
    public static IEnumerable<EventDefinition> GetExportedEvents(this TypeDefinition type)
      => type.Events.Where(e => e.AddMethod?.IsPublic ?? false);

    /// <summary>
    /// The named values of an enum type with their values.
    /// </summary>
    public static IEnumerable<(string, long)> GetExportedEnumValues(this TypeDefinition type)
      => type.Fields.Where(f => f.IsPublic && f.IsLiteral && f.Constant is not null)
                    .Select(f => (f.Name, Convert.ToInt64(f.Constant)));

    public static string GetRepr(this TypeDefinition type) => type.Name;

    public static string GetRepr(this FieldDefinition field, bool full = false)
      => full ? $"{field.FieldType.Name} {field.DeclaringType.Name}.{field.Name}" : $"{field.FieldType.Name} {field.Name}";

    public static string GetRepr(this PropertyDefinition property, bool full = false)
      => full ? $"{property.PropertyType.Name} {property.DeclaringType.Name}.{property.Name}" : $"{property.PropertyType.Name} {property.Name}";

    public static string GetRepr(this EventDefinition evt, bool full = false)
      => full ? $"event {evt.EventType.Name} {evt.DeclaringType.Name}.{evt.Name}" : $"event {evt.EventType.Name} {evt.Name}";

    public static string GetRepr(this MethodDefinition method, bool full = false)
    {
      // For a method "int Add(int a, int b)" on type Calc, the full form gives "Int32
      // Calc.Add(Int32 a, Int32 b)", because Cecil names int Int32.
      var parameters = string.Join(", ", method.Parameters.Select(p => $"{p.ParameterType.Name} {p.Name}"));
      var name = method.IsConstructor ? method.DeclaringType.Name : method.Name;
      var owner = full && !method.IsConstructor ? method.DeclaringType.Name + "." : string.Empty;
      // Constructors show the type name with no return type and never get the owner prefix, as in
      // "Calc(Int32 seed)".
      return method.IsConstructor ? $"{name}({parameters})" : $"{method.ReturnType.Name} {owner}{name}({parameters})";
    }

    /// <summary>
    /// Always the short form, since the full flag has no effect on constructors.
    /// </summary>
    public static string GetCtorRepr(this MethodDefinition ctor) => ctor.GetRepr();

    /// <summary>
    /// A member text of a type, with the type name before it when full.
    /// </summary>
    public static string GetRepr(this string member, TypeDefinition type, bool full = false)
      => full ? $"{type.Name}.{member}" : member;
  }
}
