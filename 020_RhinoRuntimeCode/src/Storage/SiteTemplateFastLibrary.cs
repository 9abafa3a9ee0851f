/*
 * Holds an in-memory set of templates and exposes them as a flat library with no hierarchy.
 * Entries come in through the constructors or Add, and reads and enumeration go through the base
 * GetCodes, while SafeGetCodes narrows the stored codes to those whose language matches the
 * library's spec. Every expand, reduce and visit override finishes at once with a completed task,
 * and no path or code is reported hidden, so paths play no part in what the library returns.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Exceptions;
using Rhino.Runtime.Code.Existing;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Text;
using Rhino.Runtime.Code.Testing;

namespace Rhino.Runtime.Code.Storage
{
    public class SiteTemplateFastLibrary<TCode> : SiteFastLibrary<TCode>, IEnumerable<TCode> where TCode : Template
    {
        /// <summary>
        /// Declared new so callers get this derived type back instead of the base library type.
        /// </summary>
        public new static SiteTemplateFastLibrary<TCode> Empty(Uri baseUri)
        {
            return new SiteTemplateFastLibrary<TCode>(baseUri);
        }

        public new static SiteTemplateFastLibrary<TCode> Empty(Uri baseUri, LanguageSpec entrySpec)
        {
            return new SiteTemplateFastLibrary<TCode>(baseUri, entrySpec);
        }

        public SiteTemplateFastLibrary(Uri baseUri) : base(baseUri) { }
        public SiteTemplateFastLibrary(Uri baseUri, LanguageSpec entrySpec) : base(baseUri, entrySpec) { }
        
        /// <summary>
        /// Overloads without a spec pass LanguageSpec.Any to the base.
        /// </summary>
        public SiteTemplateFastLibrary(Uri baseUri, TCode entry) : base(baseUri, LanguageSpec.Any, entry) { }
        public SiteTemplateFastLibrary(Uri baseUri, LanguageSpec entrySpec, TCode entry) : base(baseUri, entrySpec, entry) { }

        public SiteTemplateFastLibrary(Uri baseUri, IEnumerable<TCode> entries) : base(baseUri, LanguageSpec.Any, entries) { }
        public SiteTemplateFastLibrary(Uri baseUri, LanguageSpec entrySpec, IEnumerable<TCode> entries) : base(baseUri, entrySpec, entries) { }

        /// <summary>
        /// Storage goes through the base LockAndAdd. Together with the enumerator below, this
        /// public Add lets callers fill the library with collection-initializer syntax.
        /// </summary>
        public virtual void Add(TCode code)
        {
            LockAndAdd(code);
        }
        
        public override bool IsHidden(ILibraryPath path)
        {
            return false;
        }

        public override bool IsHidden(TCode code)
        {
            return false;
        }

        /// <summary>
        /// Does no work, and the completed task lets awaiting callers continue immediately.
        /// </summary>
        public override Task Expand(ILibraryPath path, CancellationToken token)
        {
            return Task.CompletedTask;
        }

        public override Task Expand(ILibraryPath path, ILibraryFilter filter, CancellationToken token)
        {
            return Task.CompletedTask;
        }

        public override Task Reduce(ILibraryPath path)
        {
            return Task.CompletedTask;
        }

        /// <summary>
        /// The visitor is never called.
        /// </summary>
        public override Task Visit(ILibraryVisitor visitor, CancellationToken token)
        {
            return Task.CompletedTask;
        }

        /// <summary>
        /// Where is deferred, so the language filter runs each time the result is enumerated and
        /// sees the codes stored at that moment.
        /// </summary>
        protected override IEnumerable<TCode> SafeGetCodes()
        {
            return m_codes.Where(c => m_spec.Matches(c.LanguageSpec));
        }

        protected override Task LockAndExpandPath(ILibraryPath path, CancellationToken token)
        {
            return Task.CompletedTask;
        }

        protected override Task LockAndExpandPath(ILibraryPath path, ILibraryFilter filter, CancellationToken token)
        {
            return Task.CompletedTask;
        }

        protected override Task LockAndReducePath(ILibraryPath path)
        {
            return Task.CompletedTask;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public IEnumerator<TCode> GetEnumerator()
        {
            return GetCodes().GetEnumerator();
        }
    }
}
