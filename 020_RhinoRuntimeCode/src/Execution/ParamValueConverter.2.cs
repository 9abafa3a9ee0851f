using System;
using System.Collections;
using System.Collections.Generic;
using Rhino.Runtime.Code.Display;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Annotate a class that makes use of <see cref="ParamValueConverter"/> or <see cref="ParamValueCollectionConverter"/>.
    /// </summary>
    /// 
    [AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
    public sealed class ParamValueConverterAttribute
    : Attribute
    {
        /// <summary>
        /// All three values are required; null, empty or whitespace-only text throws
        /// ArgumentException naming the argument.
        /// </summary>
        public ParamValueConverterAttribute(string category, string name, string description)
        {
            if (string.IsNullOrWhiteSpace(category))
            {
                throw new ArgumentException(nameof(category) + " can not be empty");
            }

            if (string.IsNullOrWhiteSpace(name))
            {
                throw new ArgumentException(nameof(name) + " can not be empty");
            }

            if (string.IsNullOrWhiteSpace(description))
            {
                throw new ArgumentException(nameof(description) + " can not be empty");
            }

            Category = category;
            Name = name;
            Description = description;
        }

        public string Category { get; }
        public string Name { get; }
        public string Description { get; }
    }

    /// <summary>
    /// A <see cref="ParamValueConverter"/> that deals with collections of data.
    /// </summary>
    /// 
    public abstract class ParamValueListConverter
    : ParamValueCollectionConverter
    {
        /// <summary>
        /// Item conversion is delegated to valueConverter; this class only builds the list around
        /// it.
        /// </summary>
        public ParamValueListConverter(IParamValueConverter valueConverter, ParamConverterIdentity id, string category = null, string description = null, ImageSet image = null)
            : base(valueConverter, id, category, description, image)
        {
        }

        /// <inheritdoc />
        public override bool Cast(object data, out object target)
        {
            // try to cast a list of the inner converter target type
            if (data is IEnumerable sequence)
            {
                // The list element type is TargetType, so adding an item that is not of that type
                // throws from the typed list.
                var all = CreateItemsList();
                foreach (var value in sequence)
                {
                    // do not need to cast null items
                    if (value == null)
                    {
                        // Nulls are kept in place so the output keeps the same length and order as
                        // the input.
                        all.Add(value);
                        continue;
                    }

                    if (ValueConverter.Cast(value, out var item))
                    {
                        all.Add(item);
                    }
                    else
                    {
                        // An item the inner converter rejects fails the whole cast.
                        target = null;
                        return false;
                    }
                }

                // Any enumerable whose items all convert succeeds, even an empty one, which gives an
                // empty typed list; a string is also an IEnumerable and is split into characters.
                target = all;
                return true;
            }

            // Only non-enumerable data fails; null is not IEnumerable and ends here.
            target = null;
            return false;
        }

        protected IList CreateItemsList()
        {
            // Builds List<TargetType> at runtime, e.g. a TargetType of double gives a List<double>
            // seen through IList.
            return (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(TargetType));
        }
    }
}
