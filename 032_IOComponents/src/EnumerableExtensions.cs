using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.FileIO;

namespace IOComponents
{
    /// <summary>
    /// Provides extension methods for <see cref="IEnumerable{T}"/> types.
    /// </summary>
    static class EnumerableExtensions
    {
        /// <summary>
        /// Argument checks in an iterator run only when enumeration starts, not when the method is
        /// called.
        /// </summary>
        internal static IEnumerable<TSource> TakeWhileIsNotEscapeKeyDown<TSource>(this IEnumerable<TSource> source, IGH_DocumentObject documentObject)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            if (documentObject == null)
            {
                throw new ArgumentNullException("documentObject");
            }
            // The document is looked up once; if the object has no document, the sequence is never
            // cut short.
            var document = documentObject.OnPingDocument();
            foreach (var item in source)
            { 
                // Checked before each item, so the item is dropped once an abort has been
                // requested.
                if (document?.AbortRequested ?? false)
                { 
                    break; 
                } 
                yield return item;
            } 
        }

        /// <summary>
        /// As <see cref="TakeWhileIsNotEscapeKeyDown{TSource}(IEnumerable{TSource}, IGH_DocumentObject)"/>,
        /// with the abort request checked before every <paramref name="interval"/>-th item only.
        /// </summary>
        internal static IEnumerable<TSource> TakeWhileIsNotEscapeKeyDown<TSource>(this IEnumerable<TSource> source, IGH_DocumentObject documentObject, int interval)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            if (documentObject == null)
            {
                throw new ArgumentNullException("documentObject");
            }
            var document = documentObject.OnPingDocument();
            int count = 0;
            foreach (var item in source)
            {
                if (count++ % Math.Max(1, interval) == 0 && (document?.AbortRequested ?? false))
                {
                    break;
                }
                yield return item;
            }
        }

        /// <summary>
        /// Merges two sequences of values by combining elements at the same indices,
        /// using the last element in the shortest sequence when necessary.
        /// </summary>
        /// <param name="first">The first sequence to merge.</param>
        /// <param name="second">The second sequence to merge.</param>
        /// <param name="resultSelector">A function that specifies how to combine the elements of the two sequences.</param>
        /// <typeparam name="TFirst">The type of the elements of <paramref name="first"/>.</typeparam>
        /// <typeparam name="TSecond">The type of the elements of <paramref name="second"/>.</typeparam>
        /// <typeparam name="TResult">The type of the elements of the result sequence.</typeparam>
        /// <returns>A sequence that contains merged elements of two input sequences.</returns>
        public static IEnumerable<TResult> ZipOrLast<TFirst, TSecond, TResult>(this IEnumerable<TFirst> first, IEnumerable<TSecond> second, Func<TFirst, TSecond, TResult> resultSelector)
        {
            if (first == null)
            {
                throw new ArgumentNullException("first");
            }
            if (second == null)
            {
                throw new ArgumentNullException("second");
            }
            if (resultSelector == null)
            {
                throw new ArgumentNullException("resultSelector");
            }

            using (var e1 = first.GetEnumerator())
            using (var e2 = second.GetEnumerator())
            {
                // Default until second yields its first item; if second is empty, every result
                // gets default(TSecond).
                TSecond last2 = default(TSecond);
                while (e1.MoveNext())
                {
                    // The result length always equals first's; for first = a,b,c and second = x,
                    // this gives (a,x), (b,x), (c,x).
                    yield return resultSelector(e1.Current, e2.MoveNext() ? last2 = e2.Current : last2);
                }
            }
        }

        /// <summary>
        /// Merges two sequences of values by combining elements at the same indices,
        /// repeating the last element in the shortest sequence when necessary.
        /// </summary>
        /// <param name="first">The first sequence to merge.</param>
        /// <param name="second">The second sequence to merge.</param>
        /// <param name="resultSelector">A function that specifies how to combine the elements of the two sequences.</param>
        /// <typeparam name="TFirst">The type of the elements of <paramref name="first"/>.</typeparam>
        /// <typeparam name="TSecond">The type of the elements of <paramref name="second"/>.</typeparam>
        /// <typeparam name="TResult">The type of the elements of the result sequence.</typeparam>
        /// <returns>A sequence that contains merged elements of two input sequences.</returns>
        public static IEnumerable<TResult> ZipLongest<TFirst, TSecond, TResult>(this IEnumerable<TFirst> first, IEnumerable<TSecond> second, Func<TFirst, TSecond, TResult> resultSelector)
        {
            if (first == null)
            {
                throw new ArgumentNullException("first");
            }
            if (second == null)
            {
                throw new ArgumentNullException("second");
            }
            if (resultSelector == null)
            {
                throw new ArgumentNullException("resultSelector");
            }

            using (var e1 = first.GetEnumerator())
            using (var e2 = second.GetEnumerator())
            {
                bool next1 = true, next2 = true;
                TFirst last1 = default(TFirst);
                TSecond last2 = default(TSecond);
                // Runs until both sequences are used up; once one ends, its last value is
                // repeated.
                while (next1 | next2)
                {
                    // A finished enumerator is not advanced again, because some enumerators throw
                    // after the end.
                    if (next1) next1 = e1.MoveNext();
                    if (next2) next2 = e2.MoveNext();
                    if (!(next1 | next2)) break;

                    // For first = a,b,c and second = x, this gives (a,x), (b,x), (c,x); the result
                    // is as long as the longer input.
                    yield return resultSelector(next1 ? last1 = e1.Current : last1, next2 ? last2 = e2.Current : last2);
                }
            }
        }

        /// <summary>
        /// Only items of the given type are yielded; the rest are skipped.
        /// </summary>
        public static IEnumerable<TResult> OfType<TResult>(this ManifestTable source) where TResult : ModelComponent
        {
            foreach (var value in source)
            {
                if (!(value is TResult result)) continue;
                yield return result;
            }
        }

        /// <summary>
        /// Returns a value indicating whether a given <see cref="RhinoObject"/> passes through the filters defined in this <see cref="ObjectEnumeratorSettings"/>.
        /// </summary>
        /// <param name="settings">The <see cref="ObjectEnumeratorSettings"/> instance containing the filter settings.</param>
        /// <param name="obj">The <see cref="RhinoObject"/> to check.</param>
        /// <returns>True if the object should pass through the filter; otherwise, false.</returns>
        public static bool PassFilter(this ObjectEnumeratorSettings settings, RhinoObject obj)
        {
            if (!settings.DeletedObjects && obj.IsDeleted)
            {
                return false;
            }
            // Here "active" means not a reference object, so this checks IsReference rather than
            // an active flag.
            if (!settings.ActiveObjects && !obj.IsReference)
            {
                return false;
            }
            if (!settings.ReferenceObjects && obj.IsReference)
            {
                return false;
            }
            if (!settings.IdefObjects && obj.IsInstanceDefinitionGeometry)
            {
                return false;
            }
            Type classTypeFilter = settings.ClassTypeFilter;
            if (classTypeFilter != null && !classTypeFilter.IsAssignableFrom(obj.GetType()))
            {
                return false;
            }
            // The type is tested through the model object mapping, not through obj.ObjectType
            // directly.
            if ((settings.ObjectTypeFilter & Grasshopper.Rhinoceros.Model.ModelObject.GetObjectType(obj)) == ObjectType.None)
            {
                return false;
            }
            var objectType = obj.ObjectType;
            if (!settings.IncludeLights && objectType == ObjectType.Light)
            {
                return false;
            }
            if (!settings.IncludeGrips && objectType == ObjectType.Grip)
            {
                return false;
            }
            if (!settings.IncludePhantoms && objectType == ObjectType.Phantom)
            {
                return false;
            }
            if (!settings.HiddenObjects && obj.IsHidden)
            {
                return false;
            }
            if (!settings.LockedObjects && obj.IsLocked)
            {
                return false;
            }
            if (!settings.NormalObjects && obj.IsNormal)
            {
                return false;
            }
            var attributes = obj.Attributes;
            if (settings.SpaceFilter != ActiveSpace.None && attributes.Space != settings.SpaceFilter)
            {
                return false;
            }
            var viewportFilter = settings.ViewportFilter;
            if (viewportFilter == null)
            {
                // With no viewport filter, only objects not tied to a viewport pass.
                if (attributes.ViewportId != Guid.Empty)
                {
                    return false;
                }
            }
            else if (attributes.ViewportId != viewportFilter.Id)
            {
                return false;
            }
            var layerIndex = attributes.LayerIndex;
            if (settings.LayerIndexFilter >= 0 && layerIndex != settings.LayerIndexFilter)
            {
                return false;
            }
            if (settings.VisibleFilter && !obj.Visible)
            {
                return false;
            }
            // The layer is looked up only when hidden or locked objects are excluded, because
            // hidden or locked layers then also remove their objects.
            if (!settings.HiddenObjects || !settings.LockedObjects)
            {
                Layer layer = obj.Document.Layers[layerIndex];
                if (!settings.HiddenObjects && layer.IsVisible == false)
                {
                    return false;
                }
                if (!settings.LockedObjects && layer.IsLocked)
                {
                    return false;
                }
            }
            // Selection state 0 means not selected and 3 means sub-object selected; state 3 is
            // reported only when sub-objects are checked.
            if (settings.SelectedObjectsFilter && obj.IsSelected(false) == 0)
            {
                return false;
            }
            if (settings.SubObjectSelected && obj.IsSelected(true) != 3)
            {
                return false;
            }
            string nameFilter = settings.NameFilter;
            // "*" means no name filter, so the pattern match is skipped.
            if (nameFilter != "*")
            {
                if (!Grasshopper.Utility.LikeOperator(attributes.Name, nameFilter))
                {
                    return false;
                }
            }

            return true;
        }
    }
}
