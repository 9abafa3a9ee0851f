/*
 * A deployed library limited to python language specs, whose listed codes leave out anything under
 * a pycache folder. Both constructors pass LanguageSpec.Any as the second spec, and throw a
 * LibraryException when the spec's taxon family is not "python".
 */
using System;
using Rhino.Runtime.Code.Environments;
using System.Linq;

namespace Rhino.Runtime.Code.Languages
{
    public abstract class PythonModule : DeployedLibrary
    {
        /// <summary>
        /// Name of Python pycache folder
        /// </summary>
        private const string PYCACHE = "__pycache__";

        public PythonModule(LanguageSpec pythonSpec, Uri uri) : base(pythonSpec, LanguageSpec.Any, uri)
        {
            if (pythonSpec.Taxon.Family != "python")
                throw new LibraryException("Language spec must be of python family");
        }

        public PythonModule(LanguageSpec pythonSpec, Uri uri, ICodePackageSpecifier packageSpecifier) : base(pythonSpec, LanguageSpec.Any, uri, packageSpecifier)
        {
            if (pythonSpec.Taxon.Family != "python")
                throw new LibraryException("Language spec must be of python family");
        }
        public override System.Collections.Generic.IEnumerable<LibraryEntry> GetCodes()
        {
            // This is a substring test on the full URI text, so any URI containing "__pycache__"
            // anywhere is dropped, not only pycache folder segments.
            return from c in base.GetCodes() where !c.Uri.ToString().Contains(PYCACHE) select c;
        }
    }
}
