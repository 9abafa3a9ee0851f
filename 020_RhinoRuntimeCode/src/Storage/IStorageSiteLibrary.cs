/*
 * Storage site library whose paths and codes can be tested as hidden, with an EnumerateHidden
 * setting.
 */
using Rhino.Runtime.Code.LineSpecs;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage;

public interface IStorageSiteLibrary :
    ILibrary
{
    bool EnumerateHidden { get; set; }

    bool IsHidden(ILibraryPath path);

    bool IsHidden(ICode code);
}
