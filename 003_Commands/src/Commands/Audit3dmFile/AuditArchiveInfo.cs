/*
 * Holds audit results for a 3dm archive: the writing application, authors and edit times,
 * revision, several sizes, an invalid-object count and a summary string. Every field is a settable
 * property with no validation.
 */
using System;
using Rhino;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;

namespace Commands.Commands.Audit3dmFile
{
  public class AuditArchiveInfo
  {
    public string AppName { get; set; }

    public string AppDetails { get; set; }

    public string AppURL { get; set; }

    public int ArchiveVersion { get; set; }

    public DateTime CreatedOn { get; set; }

    public string CreatedBy { get; set; }

    public bool IsValid { get; set; }

    public DateTime LastEditedOn { get; set; }

    public string LastEditedBy { get; set; }

    public string Notes { get; set; }

    public int Revision { get; set; }

    public long SerializedSizeInBytes { get; set; }

    /// <summary>
    /// Consumers must tell -1 apart from a real count of zero.
    /// </summary>
    public int InvalidObjectCount { get; set; } = -1; // Value -1 in this field means "uninitialized".

    public long LegacyAuditSizeInBytes { get; set; }

    public long AuditSizeInBytes { get; set; }

    public string AuditCommandSummary { get; set; }
  }
}
