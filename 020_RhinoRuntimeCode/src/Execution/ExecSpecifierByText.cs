/*
 * Reads the leading comment lines of a script's text, written with // or #, and turns them into
 * one ExecSpecifierResult. The result holds a target .NET framework, a platform, an async switch,
 * a virtual environment name, extra environment paths and context flags. Parse walks the lines
 * once, up to the line limit kept by the base class, and tests each line against the directive
 * patterns in a fixed order. The first pattern that takes a line ends the work on that line. The
 * .NET, platform, async and venv directives are each taken once, from their first accepted line,
 * while env paths and flags accumulate over all scanned lines.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution
{
  public sealed class ExecSpecifierByText : CodeSpecifierByText<ExecSpecifierResult>, ICodeExecSpecifier
  {
    /// <summary>
    /// Matches a whole line such as "// net7" or "# netstandard2.1", with optional version digits;
    /// the pattern ignores case, but the branches below compare the captured keyword against
    /// lower-case text, so a keyword in other case is consumed without taking any branch.
    /// </summary>
    static readonly Regex s_netSpecFinder = new Regex(@"^(\/\/|#)\s+(?<spec>net|netfx|netframework|netstandard)(?<version>([0-9.]*))?$", RegexOptions.IgnoreCase);
    static readonly Regex s_platformSpecFinder = new Regex(@"^(\/\/|#)\s+platform:\s+(?<spec>(.+))?$", RegexOptions.IgnoreCase);
    /// <summary>
    /// These two patterns are case-sensitive, need exactly one space after the colon and have no
    /// end anchor, and they are matched against the untrimmed line, so trailing characters, spaces
    /// included, become part of the captured name or path.
    /// </summary>
    static readonly Regex s_venvParser = new Regex(@"^(\/\/|#)\s*venv: (?<name>.+)");
    static readonly Regex s_pathParser = new Regex(@"^(\/\/|#)\s*env: (?<path>.+)");
    static readonly Regex s_asyncFinder = new Regex(@"^(\/\/|#)\s+async:\s*(?<result>(true|false))$", RegexOptions.IgnoreCase);
    static readonly Regex s_flagFinder = new Regex(@"^(\/\/|#)\s+flag:\s*(?<flag>.+)$", RegexOptions.IgnoreCase);

    public ExecSpecifierByText() : base(ExecSpecifierResult.NotSpecified)
    {

    }
    /// <summary>
    /// The limit is handed to the base class; Parse stops reading once its line counter reaches
    /// m_maxlines.
    /// </summary>
    public ExecSpecifierByText(int maxLines) : base(ExecSpecifierResult.NotSpecified, maxLines)
    {

    }

    protected override ExecSpecifierResult Parse(ICode code)
    {
      string text = code.Text;
      if (string.IsNullOrWhiteSpace(text))
      {
        return ExecSpecifierResult.NotSpecified;
      }
      bool netSpecified = false;
      TargetFramework netConfig = null;
      bool platformSpecified = false;
      PlatformSpec platformConfig = null;

      bool asyncSpecified = false;
      bool asyncConfig = false;
      
      bool hasVenv = false;
      string venvName = null;

      bool hasPath = false;
      HashSet<string> paths = new HashSet<string>();

      bool hasFlags = false;
      ContextOptions flagOptions = null;

      int lineNumber = TextPosition.Start.LineNumber;
      foreach(var line in text.ToLinesLazy(true, false))
      {
        if (lineNumber >= m_maxlines)
          break;
        lineNumber++;

        // Trailing whitespace is dropped for the anchored patterns, whose $ would otherwise fail
        // on a line like "// net7 ".
        var trimmedLine = line.TrimEnd();
        if (netSpecified == false)
        {
          Match regExMatch = s_netSpecFinder.Match(trimmedLine);
          if (regExMatch != null && regExMatch.Success)
          {
            var spec = regExMatch.Groups["spec"].Value ?? string.Empty;
            var version = regExMatch.Groups["version"].Value ?? string.Empty;
            // A bare major version gets ".0" so Version.TryParse can read it: "net7" becomes
            // "7.0", while "net" with no digits becomes ".0", which fails to parse.
            if (!version.Contains("."))
              version += ".0";
            // net48 is recognised from the raw captured digits, before the suffix was added, so
            // "// net48" selects the latest .NET Framework rather than .NET Core 48.0.
            if ("netframework" == spec || "netfx" == spec || ("net" == spec && "48" == regExMatch.Groups["version"].Value))
            {
              netSpecified = true;
              netConfig = TargetFramework.LatestNETFramework;
              continue;
            }
            if ("netstandard" == spec || "netfx" == spec || "net48" == spec)
            {

              netSpecified = true;
              // "netstandard2.1" yields NETStandard(2, 1); a netstandard line with no parseable
              // version, such as bare "netstandard", falls back to the latest .NET Standard.
              if (Version.TryParse(version, out var netstandardVersion))
                netConfig = TargetFramework.NETStandard(netstandardVersion.Major, netstandardVersion.Minor);
              else
                netConfig = TargetFramework.LatestNETStandard;
              continue;
            }
            if ("net" == spec && Version.TryParse(version, out var netcoreVersion))
            {
              netSpecified = true;
              netConfig = TargetFramework.NETCore(netcoreVersion.Major, netcoreVersion.Minor);
              continue;
            }
            // A matching line that took no branch, such as bare "// net", is still consumed, and a
            // later .NET line can still set the target.
            continue;
          }
        }

        if (!platformSpecified)
        {
          Match platform = s_platformSpecFinder.Match(trimmedLine);
          if (platform != null && platform.Success)
          {
            // The flag records whether the spec text parsed, so a line that fails to parse is
            // consumed yet leaves later platform lines free to set it.
            platformSpecified = PlatformSpec.TryParse(platform.Groups["spec"].Value ?? string.Empty, out platformConfig);
            continue;
          }
        }
        if (!asyncSpecified)
        {
          Match asyncmatch = s_asyncFinder.Match(trimmedLine);
          if (asyncmatch != null && asyncmatch.Success)
          {
            asyncSpecified = true;
            asyncConfig = (asyncmatch.Groups["result"].Value ?? string.Empty).Equals("true", StringComparison.OrdinalIgnoreCase);
            continue;
          }
        }
        if (!hasVenv)
        {
          Match venv = s_venvParser.Match(line);
          if (venv != null && venv.Success)
          {
            var venvStr = venv.Groups["name"].Value;
            if (string.IsNullOrWhiteSpace(venvStr))
              continue;
            hasVenv = true;
            venvName = venvStr;
            continue;
          }
        }
        
        // Env paths have no once-only guard: each non-blank one is added, and the set drops exact
        // duplicates.
        Match pathm = s_pathParser.Match(line);
        if (pathm != null && pathm.Success)
        {
          var pathStr = pathm.Groups["path"].Value;
          if (!string.IsNullOrWhiteSpace(pathStr))
          {
            hasPath = true;
            paths.Add(pathStr);
          }
          
        }
        else
        {
          var regExMatch = s_flagFinder.Match(trimmedLine);
          if (regExMatch != null && regExMatch.Success)
          {
            var flag = regExMatch.Groups["flag"].Value;
            if (!string.IsNullOrWhiteSpace(flag))
            {
              if(!hasFlags)
              {
                hasFlags = true;
                // The options object is created on the first flag, so when there are no flags the
                // result receives null instead of empty options.
                flagOptions = new ContextOptions();
              }
              // The flag, including its leading "!", is passed to UnSet.
              if(flag.StartsWith("!"))
              {
                flagOptions.UnSet(flag);
              }
              else
              {
                flagOptions.Set(flag);
              }
            }
          }
        }
      }

      return new ExecSpecifierResult(code, netSpecified, netConfig, platformSpecified, platformConfig, hasVenv, venvName, hasPath, paths, asyncSpecified, asyncConfig, hasFlags, flagOptions?.ToReadOnlyContextOptions());
    }
  }
}
