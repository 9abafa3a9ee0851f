/*
 * Base class for a language's editor support, bound to one TCode type. Each explicit ISupport or
 * ISupportResolve member, except Begin and End, first checks the matching flag in Capabilities,
 * then checks that the code is a TCode, and only then calls the public virtual overload. Derived
 * classes override those overloads, whose defaults return empty results, the given completion, or
 * the text as it is. CompleteMembers and TryGetDebuggerBrowsable build member completions by
 * reflection for derived completion code to reuse.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Editing;

namespace Rhino.Runtime.Code.Languages
{
    public abstract class LanguageSupport<TCode> : ISupport, ISupportResolve
    where TCode: Code
    {
        #region privates

        /// <summary>
        /// Method names left out of member completion by CompleteMembers. They are matched by name
        /// alone, so every overload carrying one of these names is hidden.
        /// </summary>
        protected static readonly string[] s_exclude = { "ToString", "Equals", "GetHashCode", "ReferenceEquals", "GetType", "Dispose" };

        #endregion

        #region API

        public virtual EditorLibrary GetLibrary() => null;
        /// <summary>
        /// The parameterless GetLibrary returns null by default. This one resolves libraryName
        /// through Assembly.Load, which takes a simple or full assembly name, and wraps the loaded
        /// assembly with AssemblyEditorLibrary.
        /// </summary>
        public virtual EditorLibrary GetLibrary(string libraryName)
        {
            var assembly = Assembly.Load(libraryName);

            if (assembly is object)
                return AssemblyEditorLibrary.FromAssembly(assembly);

            return null;
        }

        /// <summary>
        /// Characters reported as completion triggers: space, the member-access dot and the opening
        /// parenthesis.
        /// </summary>
        public virtual IEnumerable<char> GetCompletionTriggers()
        {
            return new[] { ' ', '.', '(' };
        }

        public abstract SupportCapabilities Capabilities { get; }


        /// <summary>
        /// Begin and End are not gated on Capabilities. They only require a TCode and throw
        /// ArgumentTypeException for any other Code.
        /// </summary>
        void ISupport.BeginSupport(Code code)
        {
            if (code is TCode tcode)
                BeginSupport(tcode);

            else
                throw new ArgumentTypeException(nameof(code), typeof(TCode));
        }

        public virtual void BeginSupport(TCode code)
        { }


        void ISupport.EndSupport(Code code)
        {
            if (code is TCode tcode)
                EndSupport(tcode);

            else
                throw new ArgumentTypeException(nameof(code), typeof(TCode));
        }

        public virtual void EndSupport(TCode code)
        { }

        /// <summary>
        /// The gate order matters. If CanDiagnose is not set, NotImplementedException is thrown
        /// even for code of the wrong type, and only when the flag is set does a non-TCode raise
        /// ArgumentTypeException.
        /// </summary>
        IEnumerable<Rhino.Runtime.Code.Diagnostics.Diagnostic> ISupport.Diagnose(SupportRequest request, Code code, DiagnoseOptions options)
        {
            if (Capabilities.CanDiagnose)
            {
                if (code is TCode tcode)
                    return Diagnose(request, tcode, options);

                throw new ArgumentTypeException(nameof(code), typeof(TCode));
            }

            throw new NotImplementedException();
        }

        public virtual IEnumerable<Rhino.Runtime.Code.Diagnostics.Diagnostic> Diagnose(SupportRequest request, TCode code, DiagnoseOptions options)
        {
            return Enumerable.Empty<Rhino.Runtime.Code.Diagnostics.Diagnostic>();
        }



        string ISupport.Format(SupportRequest request, Code code, FormatOptions options)
        {
            if (Capabilities.CanFormat)
            {
                if (code is TCode tcode)
                    return Format(request, tcode, options);

                throw new ArgumentTypeException(nameof(code), typeof(TCode));
            }

            throw new NotImplementedException();
        }

        /// <summary>
        /// The default formatting returns the code's text unchanged.
        /// </summary>
        public virtual string Format(SupportRequest request, TCode code, FormatOptions options)
        {
            return code.Text;
        }

        IEnumerable<HoverInfo> ISupport.Hover(SupportRequest request, Code code, int position, HoverOptions options)
        {
            if (Capabilities.CanHover)
            {
                if (code is TCode tcode)
                    return Hover(request, tcode, position, options);

                throw new ArgumentTypeException(nameof(code), typeof(TCode));
            }

            throw new NotImplementedException();
        }

        public virtual IEnumerable<HoverInfo> Hover(SupportRequest request, TCode code, int position, HoverOptions options)
        {
            return Enumerable.Empty<HoverInfo>();
        }

        IEnumerable<CompletionInfo> ISupport.Complete(SupportRequest request, Code code, int position, CompleteOptions options)
        {
            if (Capabilities.CanComplete)
            {
                if (code is TCode tcode)
                    return Complete(request, tcode, position, options);

                throw new ArgumentTypeException(nameof(code), typeof(TCode));
            }

            throw new NotImplementedException();
        }

        public virtual IEnumerable<CompletionInfo> Complete(SupportRequest request, TCode code, int position, CompleteOptions options)
        {
            return Enumerable.Empty<CompletionInfo>();
        }

        /// <summary>
        /// Signature help checks the CanComplete flag; no separate capability is consulted for it.
        /// </summary>
        IEnumerable<SignatureInfo> ISupport.CompleteSignature(SupportRequest request, Code code, int position, CompleteSignatureOptions options)
        {
            if (Capabilities.CanComplete)
            {
                if (code is TCode tcode)
                    return CompleteSignature(request, tcode, position, options);

                throw new ArgumentTypeException(nameof(code), typeof(TCode));
            }

            throw new NotImplementedException();
        }

        public virtual IEnumerable<SignatureInfo> CompleteSignature(SupportRequest request, TCode code, int position, CompleteSignatureOptions options)
        {
            return Enumerable.Empty<SignatureInfo>();
        }

        /// <summary>
        /// Resolving a completion is also gated on CanComplete, and the default overload returns
        /// the completion it was given, untouched.
        /// </summary>
        CompletionInfo ISupportResolve.ResolveCompletion(SupportRequest request, Code code, int position, CompletionInfo completion, CompleteOptions options)
        {
            if (Capabilities.CanComplete)
            {
                if (code is TCode tcode)
                    return ResolveCompletion(request, tcode, position, completion, options);

                throw new ArgumentTypeException(nameof(code), typeof(TCode));
            }

            throw new NotImplementedException();
        }

        public virtual CompletionInfo ResolveCompletion(SupportRequest request, TCode code, int position, CompletionInfo completion, CompleteOptions options)
        {
            return completion;
        }

        #endregion

        /// <summary>
        /// Completes on the runtime type of a live object, so a value typed as a base class lists
        /// the members of its actual class. A null object yields no entries.
        /// </summary>
        protected virtual IEnumerable<CompletionInfo> CompleteMembers(SupportRequest request, TCode code, object obj)
        {
            if (obj is null)
                return Enumerable.Empty<CompletionInfo>();

            return CompleteMembers(request, code, obj.GetType());
        }

        /// <summary>
        /// Enums return early with their value names only; for example, an enum with Red and Green
        /// gives Red and Green as EnumMember. Otherwise the public fields, properties and methods,
        /// both static and instance, are listed. Inherited public instance members are included,
        /// but inherited statics are not, because FlattenHierarchy is not set.
        /// </summary>
        protected virtual IEnumerable<CompletionInfo> CompleteMembers(SupportRequest request, TCode code, Type type)
        {
            // The HashSet keeps one of each entry that CompletionInfo treats as equal.
            var infos = new HashSet<CompletionInfo>();

            if (type.IsEnum)
            {
                foreach (var value in Enum.GetValues(type))
                    infos.Add(new CompletionInfo(value.ToString(), CompletionKind.EnumMember));

                return infos;
            }

            const BindingFlags FLAGS = BindingFlags.Static | BindingFlags.Instance | BindingFlags.Public;

            foreach (var field in type.GetFields(FLAGS))
            {
                // Members marked DebuggerBrowsable Never are hidden. Members without the attribute
                // are kept, because the helper then returns false.
                if (TryGetDebuggerBrowsable(field.GetCustomAttributes(typeof(DebuggerBrowsableAttribute), false),
                                            out var state) && state == DebuggerBrowsableState.Never)
                    continue;

                infos.Add(new CompletionInfo(field.Name, CompletionKind.Field));
            }

            foreach (var prop in type.GetProperties(FLAGS))
            {
                if (TryGetDebuggerBrowsable(prop.GetCustomAttributes(typeof(DebuggerBrowsableAttribute), false),
                                            out var state) && state == DebuggerBrowsableState.Never)
                    continue;

                // Indexers get a trailing [], so a C# indexer, which reflection reports as Item,
                // appears as Item[].
                if (prop.GetIndexParameters().Length != 0)
                    infos.Add(new CompletionInfo(prop.Name + "[]", CompletionKind.Property));

                else
                    infos.Add(new CompletionInfo(prop.Name, CompletionKind.Property));
            }

            foreach (var method in type.GetMethods(FLAGS))
            {
                if (TryGetDebuggerBrowsable(method.GetCustomAttributes(typeof(DebuggerBrowsableAttribute), false),
                                            out var state) && state == DebuggerBrowsableState.Never)
                    continue;

                // Special-name methods, such as property and event accessors and operator
                // overloads, are skipped, as are the names in s_exclude. Properties are already
                // listed above.
                if (method.IsSpecialName || s_exclude.Contains(method.Name))
                    continue;

                infos.Add(new CompletionInfo(method.Name, CompletionKind.Method));
            }

            return infos;
        }

        /// <summary>
        /// Reads the State of the first attribute in attrs and returns false for a null or empty
        /// array. In that case state is Never, but callers ignore it because they test the return
        /// value first. Callers pass only DebuggerBrowsableAttribute results, so the cast holds.
        /// </summary>
        protected static bool TryGetDebuggerBrowsable(object[] attrs, out DebuggerBrowsableState state)
        {
            state = DebuggerBrowsableState.Never;

            if (attrs is null || attrs.Length == 0)
                return false;

            state = ((DebuggerBrowsableAttribute)attrs[0]).State;
            return true;
        }

        public virtual LanguageSyntax Syntax { get; } = LanguageSyntax.None;
    }
}
