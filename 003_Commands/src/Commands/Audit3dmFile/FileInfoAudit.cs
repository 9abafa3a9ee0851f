/*
 * Holds the facts gathered when auditing a 3dm file: application details, archive version,
 * creation and last-edit records, revision, notes, validity and several byte sizes. Every member
 * is a plain settable property with no logic.
 */
using System;

namespace Commands.Commands.Audit3dmFile

{
    public class FileInfoAudit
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
        public long LegacyAuditSizeInBytes { get; set; }
        public long AuditSizeInBytes { get; set; }
        public string AuditCommandSummary { get; set; }
        /// <summary>
        /// Until a property is set, it keeps its type default: null for strings, zero for numbers,
        /// DateTime.MinValue for dates and false for IsValid.
        /// </summary>
        public FileInfoAudit() { }

        public long PreviewImageSizeInBytes { get; set; }
    }
}
