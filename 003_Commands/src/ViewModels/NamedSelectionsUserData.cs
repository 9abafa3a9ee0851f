/*
 * Rhino user data that holds a sequence of referenced ids and a named-selection object id. It
 * copies both on duplicate and writes them inside a version 1.0 chunk.
 */
using Rhino;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.FileIO;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Commands.ViewModels
{
  [Guid("26013BEF-776C-4BD5-8375-65525AF0FD6F")]
  public class NamedSelectionsUserData : UserData
  {

    public IEnumerable<Guid> NamedSelectionReferences { get; set; }
    public Guid NamedSelectionObjectId { get; set; }

    public override string Description => "NamedSelectionsData";

    public override string ToString() => Description;

    protected override void OnDuplicate(UserData source)
    {
      if (!(source is NamedSelectionsUserData same))
        return;

      NamedSelectionObjectId = same.NamedSelectionObjectId;
      // The references sequence is shared with the source rather than copied.
      NamedSelectionReferences = same.NamedSelectionReferences;
    }

    public override bool ShouldWrite => true;

    protected override bool Write(BinaryArchiveWriter archive)
    {
      archive.Write3dmChunkVersion(1, 0);

      archive.WriteGuidArray(NamedSelectionReferences);
      archive.WriteGuid(NamedSelectionObjectId);

      return !archive.WriteErrorOccured;
    }

    protected override bool Read(BinaryArchiveReader archive)
    {
      archive.Read3dmChunkVersion(out int major, out int minor);

      // Only major version 1 is read. Any other major leaves both properties unchanged, and the
      // method still returns success unless the archive reports an error.
      if (1 == major && minor >= 0)
      {
        NamedSelectionReferences = archive.ReadGuidArray();
        NamedSelectionObjectId = archive.ReadGuid();
      }

      return !archive.ReadErrorOccured;
    }
  }
}
