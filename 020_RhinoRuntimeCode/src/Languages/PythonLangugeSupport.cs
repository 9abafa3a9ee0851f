/*
 * Base for Python editor support that completes code when a '.' or ' ' is typed. It builds a small
 * Python bootstrap snippet from the text before the caret, made of import lines and simple
 * assignments. The subclass's TryEvaluate runs that snippet, and the members of the resulting
 * object are listed. Module completion combines configured names, the interpreter's builtin module
 * names (cached after the first success), packages from the code's environment, and packages and
 * scripts beside the stored file. Helpers also classify the caret position, find the current call
 * argument, and filter undefined-name diagnostics for auto-declared parameters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Text;
using Rhino.Runtime.Code.Symbols;
using Rhino.Runtime.Code.Text;
using Rhino.Runtime.Diagnostics;
using Rhino.Runtime.Code.Storage;
using System.IO;
using Rhino.Runtime.Code.Environments;

namespace Rhino.Runtime.Code.Languages
{
  using static FastArgumentChecks;

  public abstract class PythonLangugeSupport<TCode> : LanguageSupport<TCode> where TCode : Code
  {
    #region Constants

    protected const char    DOT = '.';
    protected const char    SPACE = ' ';
    protected const char    PARENTHESIS = '(';
    protected const char    PRIVATE = '_';

    protected const string  EVAL_OBJECTNAME = "__pylspobj__";
    protected const string  EVAL_MODULENAME = "__pylspmod__";

    #endregion

    #region Regex
    /// <summary>
    /// Matches lines that begin with "from" or "import" followed by whitespace; these lines are
    /// copied into the bootstrap source.
    /// </summary>
    protected static readonly Regex s_extractor = new Regex(@"^(from|import)\s"
      , RegexOptions.Multiline);

    /// <summary>
    /// Captures the dotted module name after from/import at the end of a line, allowing a trailing
    /// " import ": "from os.path import " yields "os.path".
    /// </summary>
    protected static readonly Regex s_module = new Regex(@"(from|import)\s+(?<token>[a-zA-Z_]+[a-zA-Z0-9_\.]*)( +import +)?$"
      , RegexOptions.Multiline);

    /// <summary>
    /// Used to keep a triple-quoted block's delimiters and replace the text between them with one
    /// space, so that text is not scanned for imports or assignments.
    /// </summary>
    protected static readonly Regex s_blockComment = new Regex(@"('''|"""""")\r?\n?(.+?)\r?\n?('''|"""""")",
      RegexOptions.Multiline);
    #endregion

    /// <summary>
    /// Classification returned by GetCaretLocation for the character at a caret position.
    /// </summary>
    protected enum CaretLocation
    {
      Comment,
      CommentBlock,
      StringLiteral,
      Code,
      Outside,
    }

    protected readonly PythonLanguageSupportConfigs m_configs;

    public PythonLangugeSupport(PythonLanguageSupportConfigs configs) => m_configs = configs;

    #region Complete
    /// <summary>
    /// Only a typed dot or space triggers completion; any other character returns false with null
    /// completions.
    /// </summary>
    protected bool TryEvaluteComplete(SupportRequest request, TCode code, string text, int position, char character, out IEnumerable<CompletionInfo> completions)
    {
      completions = null;

      switch (character)
      {
        case PythonLangugeSupport<TCode>.DOT:
          return TryEvaluteOnDot(request, code, text, position, out completions);
        case PythonLangugeSupport<TCode>.SPACE:
          return TryEvaluteOnSpace(request, code, text, position, out completions);
      }

      return false;
    }

    protected bool TryEvaluteOnDot(SupportRequest request, TCode code, string text, int position, out IEnumerable<CompletionInfo> completions)
    {
      completions = null;
      // The snippet defines the names the token depends on, and the token's value is read back
      // after evaluation; a null value counts as failure.
      if (TryCreateEvaluateSource(text, position, out string token, out var src)
        && TryEvaluate<object>(request, code, src, token, out object value) && value is object)
      {
        completions = CompleteMembers(request, code, value);
        return true;
      }
      return false;
    }

    protected bool TryEvaluteOnSpace(SupportRequest request, TCode code, string text, int position, out IEnumerable<CompletionInfo> completions)
    {
      completions = null;

      // The typed space at position - 1 is excluded, so the word looked up is the one just before
      // it.
      int index = position - 1;
      if (text.Substring(0, index).TryGetToken(index, out string prev))
      {
        switch (prev)
        {
          case "from":
            // After "from " only module names make sense.
            completions = CompleteModules(request, code);
            return true;
          case "import":
            {
              if (!text.TryGetLine(index, out string line))
                break;

              // For "from os import ", this evaluates "import os as __pylspmod__" and lists the
              // module's members. If there is no module token or evaluation fails, it falls back
              // to module names.
              if (TryExtractModuleToken(line, out string module)
                && TryEvaluate<object>(request, code, "import " + module + " as " + EVAL_MODULENAME, EVAL_MODULENAME, out object value) && value is object)
              {
                completions = CompleteMembers(request, code, value);
                return true;
              }

              completions = CompleteModules(request, code);
              return true;
            }
        }
      }

      return false;
    }

    #endregion

    #region Utilities

    /// <summary>
    /// Counts the top-level commas between the last open parenthesis and the caret to get a
    /// zero-based argument index. Nested brackets raise scopeCount, so their commas are ignored:
    /// "f(a, g(b, c), " gives 2.
    /// </summary>
    protected bool TryGetFunctionArgument(string text, int position, out int parensIndex, out int argindex)
    {
      argindex = 0;
      if (text.TryGetLastOpenParenthesis(position, out parensIndex))
      {
        argindex = 0;
        int scopeCount = 0;
        for (int i = parensIndex + 1; i < position; i++)
        {
          switch (text[i])
          {
            case '(':
            case '[':
            case '{':
              scopeCount++;
              break;
            case ')':
            case ']':
            case '}':
              scopeCount--;
              break;
            case ',':
              if (scopeCount == 0)
                argindex++;
              break;
          }
        }
        return true;
      }
      return false;
    }

    protected bool TryCreateEvaluateSource(string text, int position, out string token, out string boostrapSource)
    {
      boostrapSource = null;
      int index = position - 1;
      string code = text.Substring(0, index);
      if(code.TryGetToken(index, out token))
      {
        // The token's dotted parts, such as "a" and "b" for "a.b", are the names whose assignments
        // are kept.
        var tokenRanks = token.Split(DOT);
        if (text.TryGetPosition(index, out TextPosition tPosition))
        {
          int line_At = 1;
          var sourceBuilder = new StringBuilder();
          code = PythonLangugeSupport<TCode>.s_blockComment.Replace(code, @"$1 $3");
          foreach (var line in code
            .ToLinesLazy(true))
          {
            // The caret's line ends the scan: it contributes only an "import module" line if it
            // names a module, and nothing otherwise.
            if (line_At == tPosition.LineNumber)
            {
              if (!TryExtractModuleToken(line, out string module))
                break;

              sourceBuilder.Append("import ");
              sourceBuilder.AppendLine(module);
              break;
            }

            if (PythonLangugeSupport<TCode>.s_extractor.IsMatch(line))
            {
              sourceBuilder.AppendLine(line);
            }
            else
            {
              // An assignment to any token part is kept only when its right side is a single
              // alphanumeric word, as in "x = 5" for token "x.real". The line is trimmed so
              // indentation does not break the snippet.
              var assignTest = new Regex(@"(" + String.Join("|", tokenRanks) + @")\s*=\s*[a-zA-Z0-9]+$",
                RegexOptions.Multiline);
              if (assignTest.IsMatch(line))
              {
                sourceBuilder.AppendLine(line.TrimStart());
              }
            }
            // Lines are counted from 1 to match tPosition.LineNumber.
            line_At++;
          }

          boostrapSource = sourceBuilder.ToString();
          return true;
        }
      }
      return false;
    }
    #endregion

    #region Legacy Completion

    /// <summary>
    /// Reads the named "token" group of s_module; the line must contain from/import for this to
    /// succeed.
    /// </summary>
    private bool TryExtractModuleToken(string line, out string module)
    {
      module = null;
      Match match = s_module.Match(line);
      if (match.Success)
      {
        module = match.Groups["token"].Value;
        return true;
      }
      return false;
    }

    /// <summary>
    /// Implemented by the subclass: it runs text and returns the value of the expression token. The
    /// overload below returns that value as a sequence.
    /// </summary>
    protected abstract bool TryEvaluate<T>(SupportRequest request, TCode code, string text, string token, out T value);
    protected abstract bool TryEvaluate<T>(SupportRequest request, TCode code, string text, string token, out IEnumerable<T> values);

    /// <summary>
    /// Builtin module names cache; an empty result leaves it empty, so the query is retried on the
    /// next completion.
    /// </summary>
    protected IEnumerable<string> m_builtinModules = Enumerable.Empty<string>();
    /// <summary>
    /// Lazy iterator. Configured modules come first, then builtins, environment packages, and
    /// finally names from the script's folder.
    /// </summary>
    protected virtual IEnumerable<CompletionInfo> CompleteModules(SupportRequest request, TCode code)
    {

      foreach (var completion in m_configs.Completion.Modules)
      {
        yield return new CompletionInfo(completion, CompletionKind.Module);
      }

      if (!m_builtinModules.Any() && TryEvaluate<string>(request, code, "import sys", "sys.builtin_module_names", out IEnumerable<string> values))
        m_builtinModules = values;

      IEnumerable<string> moduleNames = m_builtinModules;
      if (!this.m_configs.Completion.IncludePrivateMembers)
      {
        // Names starting with '_' are dropped unless private members are enabled; empty names are
        // dropped too.
        moduleNames = moduleNames.Where(i => i.Length >= 1 && i[0] != PythonLangugeSupport<TCode>.PRIVATE);
      }

      foreach (var completion in moduleNames)
      {
        yield return new CompletionInfo(completion, CompletionKind.Module);
      }

      IEnviron environ = code.Environ;
      if (environ is object)
      {
        foreach (var package in environ.QueryPackages())
        {
          yield return new CompletionInfo(package.Id, CompletionKind.Module);
        }
      }

      if(code.HasStorage)
      {
        var u = code.Storage.Uri;
        if(u is object && u.IsFile)
        {
          var path = u.ToNormPath();
          if(path is object && File.Exists(path))
          {
            var name = Path.GetFileName(path);
            var dir = Path.GetDirectoryName(path);
            // Without a folder there is nothing more to add, and this is the last source, so
            // enumeration ends here.
            if(string.IsNullOrWhiteSpace(dir))
              yield break;

            foreach(var subDir in Directory.GetDirectories(dir))
            {
              // Subfolders with an __init__.py file are offered as packages under their folder
              // name.
              if(File
                .Exists(Path.Combine(subDir, "__init__.py"))) // if has ___init___
              {
                yield return new CompletionInfo(Path.GetFileName(subDir), CompletionKind.Module);
              }
            }

            var friendFiles = Directory.GetFiles(dir, "*.py");
            foreach(var file in friendFiles)
            {
              // Sibling .py files are offered by name without extension, except the script itself,
              // compared case-insensitively.
              if(!Path.GetFileName(file).Equals(name, StringComparison.OrdinalIgnoreCase))
              {
                yield return new CompletionInfo(Path.GetFileNameWithoutExtension(file), CompletionKind.Module);
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Decides whether an undefined-name diagnostic refers to a name the host declares itself. Such
    /// names are "__this__" and all auto-declared input and output parameter names.
    /// </summary>
    protected class UndefinedNameFinder
    {
      protected static readonly string[] s_skip = new string[] { @"__this__" };

      protected readonly Regex m_finder;
      protected readonly string m_groupName;
      protected readonly string[] m_names;

      public UndefinedNameFinder(Code code, Regex finder, string groupName)
      {
        this.m_finder = finder;
        this.m_groupName = groupName;
        m_names = s_skip
          .Concat(code.Inputs.Where(p => p.AutoDeclare).Select(p => p.Name))
          .Concat(code.Outputs.Where(p => p.AutoDeclare).Select(p => p.Name))
          .ToArray();
      }

      public bool ShouldSkip(string diagnostic)
      {
        var match = this.m_finder.Match(diagnostic);
        if (match.Success)
        {
          // The finder regex must define a "param" group; its captured text is checked against the
          // declared names.
          var caught = match.Groups[@"param"].Value ?? string.Empty;
          if (m_names.Contains(caught))
            return true;
        }

        return false;
      }

    }

    /// <summary>
    /// Walks the text with a one-based index, tracking whether it is inside code, a comment, a
    /// string or a triple-quoted block. On reaching position, it returns the state before that
    /// character, together with the character. For "x = 'a'" and position 6, character is 'a' and
    /// the result is StringLiteral. A position past the end returns Outside.
    /// </summary>
    protected static CaretLocation GetCaretLocation(
     string text,
     int position,
     out char character)
    {
      character = '\0';
      var location = CaretLocation.Code;
      int index = 1;
      char prev = '\0';
      bool doubleQuoted = false;
      foreach (var curr in text)
      {
        if (index == position)
        {
          character = curr;
          return location;
        }

        switch (curr)
        {
          case '\'':
          case '\"':
            switch (location)
            {
              case CaretLocation.CommentBlock:
                // A block closes only on three quotes of the kind that opened it.
                location =
                  Is3BlockQuotes(index - 1, text, curr) && curr == (doubleQuoted ? '\"' : '\'')
                  ? CaretLocation.Code : location;
                break;
              case CaretLocation.StringLiteral:
                // A literal closes on its own quote kind unless the previous character is a
                // backslash.
                location =
                  CaretLocation.StringLiteral == location && curr == (doubleQuoted ? '\"' : '\'') && prev != '\\'
                  ? CaretLocation.Code : location;
                break;
              case CaretLocation.Code:
                // An opening quote starts a block if three quotes follow each other, or a literal
                // otherwise, and records which quote kind opened it.
                location =
                  Is3BlockQuotes(index - 1, text, curr)
                  ? CaretLocation.CommentBlock : CaretLocation.StringLiteral;
                doubleQuoted = curr == '\"';
                break;
            }
            break;
          case '\n':
            // A newline ends line comments and unclosed literals, but not triple-quoted blocks.
            location =
              CaretLocation.Comment == location
              || CaretLocation.StringLiteral == location
              ? CaretLocation.Code : location;
            break;
          case '#':
            // '#' starts a comment only from code, not inside strings or blocks.
            location =
              CaretLocation.Code == location
              ? CaretLocation.Comment : location;
            break;
        }

        prev = curr;
        index++;
      }
      return CaretLocation.Outside;
    }

    /// <summary>
    /// index is the zero-based position of the current quote; this checks, within bounds, that the
    /// next two characters are the same quote.
    /// </summary>
    private static bool Is3BlockQuotes(int index, string text, char quote) => text.Length > index + 2 && text[index + 1] == quote && text[index + 2] == quote;

    #endregion

  }
}
