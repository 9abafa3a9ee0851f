/*
 * Exposure choices for project code, each tagged with a lowercase EnumValueName such as expose or
 * legacy.
 */
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Projects;

public enum ProjectCodeExposure
{
    [EnumValueName("expose")] Expose,
    [EnumValueName("legacy")] ExposeLegacy,
    [EnumValueName("exclude")] Exclude,
    [EnumValueName("unsupported")] ExcludeUnsupported,
}
