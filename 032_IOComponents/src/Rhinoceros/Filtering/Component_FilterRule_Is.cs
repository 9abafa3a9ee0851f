/*
 * Builds two opposite predicates that test whether the value stored under a key on an object is of
 * a named kind of type. The Type input is first looked up in the alias table; only if no alias
 * matches is it parsed as a .NET type name through the local resolver. The result is a set of
 * candidate types that both predicates capture along with the key. On each call a predicate reads
 * the keyed value and runs the same ordered checks, and the second predicate returns the opposite
 * answer in every branch.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;
using Newtonsoft.Json.Linq;
using Rhino.Geometry;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Params;
using Rhino.Display;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Filtering
{
    public partial class Component_FilterRule_Is : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.hidden;
        public override Guid ComponentGuid => new Guid("{B3499032-83E0-49EB-BE3B-9F706A091B15}");
        protected override Bitmap Icon => Resources.FilterRules_Equality_24x24;

        public Component_FilterRule_Is()
        : base("Is Filter", "Is", "Create a filter that determines if an attribute is of the specified type", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Alias names are matched without regard to case. The marker interfaces IMissing, IEmpty
        /// and IVoid are never tested against the value's type; they switch the predicates into
        /// modes that check for an absent key, an empty collection, or a null or empty value. The
        /// "null" entry is an empty set, which matches only a null value. The predicates capture
        /// these sets as they are, so changing one would affect every filter built from that alias.
        /// </summary>
        private readonly Dictionary<string, HashSet<Type>> TypeAlias = new Dictionary<string, HashSet<Type>>(StringComparer.OrdinalIgnoreCase)
        {
            { "System.Void", new HashSet<Type> { typeof(void) } },
            { "null",        new HashSet<Type>() },
            { "missing",     new HashSet<Type> { typeof(Types.IMissing) } },
            { "empty",       new HashSet<Type> { typeof(Types.IEmpty) } },
            { "void",        new HashSet<Type> { typeof(Types.IVoid) } },
            { "text",        new HashSet<Type> { typeof(string) } },
            { "boolean",     new HashSet<Type> { typeof(bool) } },
            { "integer",     new HashSet<Type> { typeof(System.Numerics.BigInteger), typeof(byte), typeof(sbyte), typeof(ushort), typeof(short), typeof(uint), typeof(int), typeof(ulong), typeof(long) } },
            { "number",      new HashSet<Type> { typeof(System.Numerics.Complex), typeof(float), typeof(double), typeof(System.Numerics.BigInteger), typeof(byte), typeof(sbyte), typeof(ushort), typeof(short), typeof(uint), typeof(int), typeof(ulong), typeof(long) } },
            { "date",        new HashSet<Type> { typeof(DateTime), typeof(Types.IPureDate) } },
            { "time",        new HashSet<Type> { typeof(DateTime), typeof(Types.IPureTime) } },
            { "guid",        new HashSet<Type> { typeof(Guid) } },
            { "color",       new HashSet<Type> { typeof(ModelColor), typeof(Color), typeof(Color4f) } },
        };

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Type resolver for the Type.GetType call below; it ignores its assembly argument. A
            // name without a dot is looked up as System.<name> in the core library, so "Int32"
            // gives System.Int32. A name starting with Grasshopper.Rhinoceros is looked up in the
            // assembly of ModelContent, and any other name goes to Type.GetType. An unknown name
            // yields null rather than throwing.
            Type SolveTypeName(Assembly assembly, string unsolvedTypeName, bool ignoreCase)
            {
                if (!unsolvedTypeName.Contains('.')) return typeof(object).Assembly.GetType($"System.{unsolvedTypeName}", false, ignoreCase);
                else if (unsolvedTypeName.StartsWith("Grasshopper.Rhinoceros", ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal)) return typeof(ModelContent).Assembly.GetType(unsolvedTypeName, false, ignoreCase);
                else return Type.GetType(unsolvedTypeName, false, ignoreCase);
            }

            // 1.1. Declare placeholder variables and assign initial invalid data.
            //      This way, if the input parameters fail to supply valid data, we know when to abort.
            int i = 0;
            // Inputs are read by position, key first and then type name. A missing input or a null
            // string ends the solve and leaves the outputs unset.
            if (!TryGetData(DA, inputs[i++].Param.Name, out GH_String key)) return;
            if (!TryGetData(DA, inputs[i++].Param.Name, out GH_String typeName)) return;
            var keyValue = key?.Value;
            if (keyValue == null) return;
            var typeNameValue = typeName?.Value;
            if (typeNameValue == null) return;
            // A blank Type input becomes "void", so it tests for a null or empty value.
            if (typeNameValue == string.Empty) typeNameValue = "void";

            // 1.2 Prepare
            if (!TypeAlias.TryGetValue(typeNameValue, out var types))
            {
                // The assembly resolver returns null for every name, and the lookup ignores case.
                // A name that is neither an alias nor a resolvable type raises an error and sets
                // no outputs.
                Func<AssemblyName, Assembly> assemblyResolver = x => null;
                var type = Type.GetType(typeName.Value, assemblyResolver, SolveTypeName, false, true);
                if (type != null) types = new HashSet<Type> { type };
                else { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{typeNameValue}' is not valid type name"); return; }
            }

            // 2. Declare predicates.
            i = 0;
            // Outputs are written by position: index 0 is Is and index 1 is Is Not. Checks run in
            // a fixed order. A missing key is decided before the value is used, and empty or void
            // is decided before the null test. Otherwise a non-null value passes if any type in
            // the set is assignable from its runtime type, so an int matches "number" but a string
            // does not.
            TrySetData(DA, outputs[i++].Param.Name, () => new GH_Predicate(x =>
            {
                var hasValue = ReflectionExtensions.TryGetPropertyValue(keyValue, x, out var _value, true);
                if (types.Contains(typeof(Types.IMissing))) return !hasValue;
                var isNull = _value == null;
                var isEmpty = _value is ICollection collection && collection.Count == 0;
                if (types.Contains(typeof(Types.IEmpty))) return isEmpty;
                if (types.Contains(typeof(Types.IVoid))) return isNull || isEmpty;
                if (isNull) return types.Count == 0;
                // The "date" and "time" aliases pair DateTime with a marker, so a DateTime passes
                // only if GH_Convert.IsPureDate or IsPureTime accepts it. A set holding only
                // DateTime, as parsed from "DateTime", just tests whether the value is a DateTime.
                if (types.Contains(typeof(DateTime)))
                {
                    if (types.Contains(typeof(Types.IPureDate)))
                    {
                        if (_value is DateTime date) return GH_Convert.IsPureDate(date);
                        else return false;
                    }
                    else if (types.Contains(typeof(Types.IPureTime)))
                    {
                        if (_value is DateTime datetime) return GH_Convert.IsPureTime(datetime);
                        else return false;
                    }
                    else if (types.Count == 1) return _value is DateTime;
                }
                return types.Any(t => t.IsAssignableFrom(_value.GetType()));
            }, PredicateDescription(keyValue, $"is {typeNameValue}")));

            // Each branch returns the negation of the Is branch, so for a given value exactly one
            // of the two outputs passes. With "missing" this predicate passes when the key exists,
            // and with "null" it passes for any non-null value.
            TrySetData(DA, outputs[i++].Param.Name, () => new GH_Predicate(x =>
            {
                var hasValue = ReflectionExtensions.TryGetPropertyValue(keyValue, x, out var _value, true);
                if (types.Contains(typeof(Types.IMissing))) return hasValue;
                var isNull = _value == null;
                var isEmpty = _value is ICollection collection && collection.Count == 0;
                if (types.Contains(typeof(Types.IEmpty))) return !isEmpty;
                if (types.Contains(typeof(Types.IVoid))) return !(isNull || isEmpty);
                if (isNull) return types.Count != 0;
                if (types.Contains(typeof(DateTime)))
                {
                    if (types.Contains(typeof(Types.IPureDate)))
                    {
                        if (_value is DateTime date) return !GH_Convert.IsPureDate(date);
                        else return true;
                    }
                    else if (types.Contains(typeof(Types.IPureTime)))
                    {
                        if (_value is DateTime datetime) return !GH_Convert.IsPureTime(datetime);
                        else return true;
                    }
                    else if (types.Count == 1) return !(_value is DateTime);
                }
                return types.All(t => !t.IsAssignableFrom(_value.GetType()));
            }, PredicateDescription(keyValue, $"is not {typeNameValue}")));
        }
        /// <summary>
        /// Key "Layer" with "is text" gives "{0}.Layer is text". A blank key drops both the dot and
        /// the key, giving "{0} is text".
        /// </summary>
        string PredicateDescription(string key, string type)
        {
            if (string.IsNullOrWhiteSpace(key)) return "{0} " + type;
            else return "{0}." + key + " " + type;
        }
        /// <summary>
        /// Type defaults to "void", so an unconnected Type input tests for a null or empty value.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelAttributeKey { Name = "Key",  NickName = "K",  Description = "The key to use as a filtering criteria", BaseProperty = "UserText" }),
            new ParamDefinition(new Param_String { Name = "Type", NickName = "T", Description = "The type to compare" }.SetDefaultValue("void")),
        };
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Predicate { Name = "Is", NickName = "∈", Description = "A filter that determine if an attribute is of a specific type" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Predicate { Name = "Is Not", NickName = "∉", Description = "A filter that determine if an attribute is not of a specific type" }, ParamRelevance.Primary),
        };
    }
}
