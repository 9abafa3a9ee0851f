// Stands in for QWhale.Syntax.CodeCompletion.ReflectionRepository: keeps the assemblies and named types registered for completion.
using System;
using System.Collections.Generic;
using System.Reflection;

namespace QWhale.Syntax.CodeCompletion
{
    /// <summary>
    /// Keeps each assembly once, skipping null, and types by name, where a repeated name replaces
    /// the earlier type; caseSensitive is ignored here.
    /// </summary>
    public class ReflectionRepository
    {
        private readonly List<Assembly> assemblies = new List<Assembly>();
        private readonly Dictionary<string, Type> types = new Dictionary<string, Type>();

        public ReflectionRepository(bool caseSensitive, ISyntaxTree syntaxTree)
        {
            SyntaxTree = syntaxTree;
        }

        public ISyntaxTree SyntaxTree { get; private set; }
        public IList<Assembly> Assemblies { get { return assemblies; } }
        public IDictionary<string, Type> Types { get { return types; } }

        public void RegisterAssembly(Assembly assembly)
        {
            if (assembly != null && !assemblies.Contains(assembly))
                assemblies.Add(assembly);
        }

        public void RegisterType(string name, Type type)
        {
            types[name] = type;
        }
    }
}
