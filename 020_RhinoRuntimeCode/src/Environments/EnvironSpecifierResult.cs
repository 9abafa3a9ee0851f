using Rhino.Runtime.Code.Text;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Environments;

public sealed class EnvironSpecifierResult : CodeSpecifierResult
{
    /// <summary>
    /// The shared empty singleton
    /// </summary>
    public static EnvironSpecifierResult Empty { get; } = new EnvironSpecifierResult();

    /// <summary>
    /// True if the language specifier has '// venv: environ_id'
    /// </summary>
    public bool HasEnvironId { get; }

    /// <summary>
    /// The environment id defined in the comment line, if any
    /// </summary>
    public string EnvironId { get; } = string.Empty;

    /// <summary>
    /// The additional environment search paths defined on comments lines, if any
    /// </summary>
    public IEnumerable<string> SearchPaths { get; } = Enumerable.Empty<string>();

    /// <summary>
    /// Empty result ctor
    /// </summary>
    private EnvironSpecifierResult() : base(false) {}

    /// <summary>
    /// A result instance that indicates the script is specifying an environment id
    /// </summary>
    /// <param name="code"></param>
    /// <param name="environId"></param>
    public EnvironSpecifierResult( ICode code, string environId ) : base( false, code )
    {
        // Rejects null, empty and whitespace ids with ArgumentException.
        if ( string.IsNullOrWhiteSpace( environId ) )
        {
            throw new ArgumentException( "environId can not be null or empty" );
        }
        
        EnvironId = environId;
        // Always true here because blank ids were rejected above.
        HasEnvironId = !string.IsNullOrWhiteSpace( environId );
    }
    
    /// <summary>
    /// A result instance that indicates the script is specifying an environment id and additional env paths
    /// </summary>
    /// <param name="code"></param>
    /// <param name="environId"></param>
    /// <param name="searchPaths"></param>
    public EnvironSpecifierResult( ICode code, string environId, IEnumerable<string> searchPaths ) : base( false, code )
    {
        if ( string.IsNullOrWhiteSpace( environId ) )
        {
            throw new ArgumentException( "environId can not be null or empty" );
        }
        
        EnvironId = environId;
        HasEnvironId = !string.IsNullOrWhiteSpace( environId );
        // Distinct is deferred, so SearchPaths re-reads searchPaths on every enumeration.
        SearchPaths = searchPaths.Distinct();
    }

    /// <summary>
    /// A result instance that indicates the script is specifying additional environment paths,
    /// or using the python executable found in the platform venv (eg. from path or specified in user config)
    /// </summary>
    /// <param name="code"></param>
    /// <param name="searchPaths"></param>
    public EnvironSpecifierResult( ICode code, IEnumerable<string> searchPaths ) : base( false, code )
    {
        HasEnvironId = false;
        SearchPaths = searchPaths.Distinct();
    }

}
