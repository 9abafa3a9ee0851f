// Stands in for QWhale.Syntax.Parser, the scheme-driven parser: holds its settings, parses nothing.
using System.ComponentModel;
using QWhale.Syntax.CodeCompletion;

namespace QWhale.Syntax
{
    public class Parser : Component, ILexer
    {
        private readonly SyntaxTree syntaxTree = new SyntaxTree();

        public int DefaultState { get; set; }
        public SyntaxOptions Options { get; set; }
        public string XmlScheme { get; set; }
        public ISyntaxTree SyntaxTree { get { return syntaxTree; } }
        public ReflectionRepository CompletionRepository { get; set; }
    }
}
