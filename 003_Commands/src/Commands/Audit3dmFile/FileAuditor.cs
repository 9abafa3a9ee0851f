using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Rhino;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands.Audit3dmFile
{
  public sealed class FileAuditor
  {
    public AuditArchiveInfo ArchiveInfo { get; private set; }

    public List<AuditEntry> AuditEntries { get; private set; }

    public List<AuditEntry> AuditEntriesLegacy { get; private set; }

    public string AuditTextLog { get; private set; }

    public List<LayerLite> Layers { get; private set; }

    public Dictionary<ModelComponentType, List<Guid>> ComponentIdsByTable { get; private set; }

    public List<File3dmPlugInDetails> LoadedPlugins { get; private set; }

    public string FilePath { get; private set; }

    /// <summary>
    /// Audit command summary pre-computed in background thread to prevent
    /// UI freeze when opening large files.
    /// </summary>
    public string PreComputedAuditCommandSummary { get; set; }

    /// <summary>
    /// Invalid-object count pre-computed alongside <see cref="PreComputedAuditCommandSummary"/>
    /// off the UI thread. -1 if not yet computed; 0 for unreadable/empty file.
    /// </summary>
    public int PreComputedInvalidObjectCount { get; set; } = -1;

    /// <summary>
    /// User-assigned ids of "collapsed" (Smaller Items) source items in the
    /// Treemap, for O(1) membership tests during rendering, hit-testing and
    /// drill-in guarding. Computed by <see cref="ComputeSmallerItems"/>.
    /// </summary>
    public HashSet<Guid> SmallerItemsIds { get; private set; } = new HashSet<Guid>();

    /// <summary>
    /// Maps each Smaller Items bucket's synthetic id to the source item ids
    /// rolled up into it, so the Inspector can list them as bullets.
    /// </summary>
    public Dictionary<Guid, List<Guid>> SmallerItemsChildIds { get; private set; } =
      new Dictionary<Guid, List<Guid>>();

    /// <summary>
    /// Maps a parent (container) item's user-assigned id to the synthetic
    /// Smaller Items bucket id of the items rolled up inside that parent.
    /// Absent for the root bucket since it has no visual container.
    /// </summary>
    public Dictionary<Guid, Guid> ParentToSmallerItemsId { get; private set; } =
      new Dictionary<Guid, Guid>();

    /// <summary>Synthetic id of the bucket holding the top-level smaller items.</summary>
    public static readonly Guid RootSmallerItemsId =
      new Guid("A0A0A0A0-A0A0-A0A0-A0A0-A0A0A0A0A0A0");

    private static readonly Guid s_rdkPlugInId = new Guid("16592D58-4A2F-401D-BF5E-3B87741C1B1B");

    private static readonly HashSet<Guid> s_builtInApplicationIds = new HashSet<Guid>
    {
      new Guid("16D0ECA6-0359-4E4C-9F0E-F269FD476CC4"),
      new Guid("A7BBFF3C-FF19-4883-858D-B1E7DB4F1A7E"),
      new Guid("E2143A46-BB01-4B0C-AC4D-C34B5652FAE0"),
      new Guid("60515F84-8F7F-41DA-801D-1C87E32F88F5"),
      new Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B"),
      new Guid("78464C2C-9AEB-456E-8C27-865A524F5CA0"),
      new Guid("868C63F5-3760-4A45-8600-5399CC57B47C"),
      new Guid("953A29B7-895D-4389-9374-F5106F10D17D"),
      new Guid("17B3ECDA-17BA-4E45-9E67-A2B8D9BE520D"),
      new Guid("C8CDA597-D957-4625-A4B3-A0B510FC30D4"),
      new Guid("7B0B585D-7A31-45D0-925E-BDD7DDF3E4E3"),
      new Guid("523BFE6E-EF49-4B75-A8D6-253FAF5044D3"),
      new Guid("50EDE5C9-1487-4B4C-B3AA-6840B460E3CF"),
      new Guid("9421EE97-E895-47BC-99EB-5FD1BA35B367"),
      new Guid("132F2340-DB90-494E-BF02-C36F0EA3197C"),
      new Guid("4307B91D-6A9D-478E-B0A2-7C577997C663"),
      new Guid("F73F2953-A244-44C2-B7C2-7E27390D1196"),
    };

    private List<AuditEntry> m_layerOrganizedCache;

    private const File3dm.TableTypeFilter ComponentDetailTables = (File3dm.TableTypeFilter)0x3F968u;

    private const string LayerPathSeparator = "::";

    public FileAuditor()
    {
    }

    /// <summary>
    /// When true, the Object Table child of the Audit Entries is replaced by a synthetic
    /// authored-layer tree: each row continues to represent its underlying object, but is
    /// re-parented under a synthetic group entry representing its authored Rhino.DocObjects.Layer.
    /// Initialized to <c>true</c>.
    /// </summary>
    public bool OrganizeObjectTableByLayer
    {
      get => m_organizeObjectTableByLayer;
      set
      {
        if (m_organizeObjectTableByLayer == value)
          return;

        m_organizeObjectTableByLayer = value;
        InvalidateLayerOrganizationCache();
      }
    }

    private bool m_organizeObjectTableByLayer = true;

    /// <summary>
    /// Set true by <see cref="FillInDetails"/> when live resolution retroactively
    /// corrects an object's <see cref="AuditEntry.LayerIndex"/> after parse time.
    /// Callers gate synthetic-layer cache invalidation on this flag so the cache
    /// is left intact when no correction happened.
    /// </summary>
    public bool LayerOrganizationChanged { get; private set; } = false;

    public void Reset()
    {
      FilePath = null;
      ArchiveInfo = null;
      AuditEntries = null;
      AuditEntriesLegacy = null;
      AuditTextLog = null;
      Layers = null;
      LoadedPlugins = null;
      ComponentIdsByTable = null;
      PreComputedAuditCommandSummary = null;
      PreComputedInvalidObjectCount = -1;
      SmallerItemsIds.Clear();
      SmallerItemsChildIds.Clear();
      ParentToSmallerItemsId.Clear();
      InvalidateLayerOrganizationCache();
      m_entryById = null;
      m_objectIdsByRenderMaterialId = null;
    }

    public int Audit3dmFile(string path, string legacyAudit, IProgress<int> progress, CancellationToken cancelToken)
    {
      if (string.IsNullOrWhiteSpace(path))
        return -1;

      this.FilePath = path;

      if (string.IsNullOrEmpty(this.FilePath) || !System.IO.File.Exists(this.FilePath))
        return -1;

      progress?.Report(0);
      ReadArchiveInfo();
      progress?.Report(5);

      // Update the FileAuditor with all the info
      AuditTextLog = legacyAudit;
      AuditEntries = new List<AuditEntry>();
      InvalidateLayerOrganizationCache();
      m_entryById = null;
      m_objectIdsByRenderMaterialId = null;

      // File length is used to interpolate a smooth 5 → 49 progress band over
      // the table-record parse.
      var fileInfo = new System.IO.FileInfo(FilePath);
      long fileLengthBytes = fileInfo.Length;
      int lastReportedProgress = 5;

      // Walk the top-level chunks of the archive
      using (var archive = new BinaryArchiveFile(FilePath, BinaryArchiveMode.Read3dm))
      {
        // A file that exists but won't open or has no valid start section returns 1, the same code
        // as cancellation. -1 is kept for a missing or blank path.
        if (!archive.Open())
          return 1;

        int archiveVersion;
        string commentBlock;
        if (!archive.Reader.Read3dmStartSection(out archiveVersion, out commentBlock))
          return 1;
        if (!string.IsNullOrEmpty(commentBlock))
          ParseCommentBlock(commentBlock);

        while (!archive.Reader.AtEnd())
        {
          if (cancelToken.IsCancellationRequested)
            break;

          var currentFileOffset = archive.Reader.CurrentPosition;

          // Fine-grained progress through the 5–49 table-record band.
          if (fileLengthBytes > 0)
          {
            // Scale the offset into 44 steps above 5 and clamp at 49, so a 1000-byte file at
            // offset 500 reports 5 + 22000/1000 = 27. The multiply runs before the divide so
            // integer division does not floor every step to zero.
            int interpolated = 5 + (int)((long)(currentFileOffset * 44) / fileLengthBytes);
            if (interpolated > 49)
              interpolated = 49;
            if (interpolated != lastReportedProgress)
            {
              progress?.Report(interpolated);
              lastReportedProgress = interpolated;
            }
          }

          uint typeCode;
          long valueLength;
          if (!archive.Reader.BeginRead3dmChunk(out typeCode, out valueLength))
            break;

          // The end-of-file chunk is closed before the break so the reader is left balanced when
          // the archive is closed.
          if (typeCode == File3dmTypeCodes.TCODE_ENDOFFILE)
          {
            archive.Reader.EndRead3dmChunk(true);
            break;
          }

          if (typeCode == File3dmTypeCodes.TCODE_OBJECT_TABLE)
          {
            // Phase 1: read only the record headers of the object table so the sizes are known immediately.
            // Detailed parsing of the records is deferred to LoadDetailedDataForEntries.
            var tableEntry = AuditEntry.Create(currentFileOffset, typeCode);
            tableEntry.IsTable = true;
            tableEntry.FileOffset = currentFileOffset;
            tableEntry.SizeInBytes = valueLength;
            tableEntry.Children = new List<AuditEntry>();

            // Only headers are read here. Each child has HasDetailedData = false and an offset,
            // which LoadDetailedDataForEntries later uses to seek back to it.
            ReadTableRecordsMinimal(archive.Reader, tableEntry, progress, fileLengthBytes, ref lastReportedProgress, cancelToken);

            AuditEntries.Add(tableEntry);
            archive.Reader.EndRead3dmChunk(true);

            continue;
          }

          // All other top-level chunks are parsed from their text dump.
          archive.Reader.EndRead3dmChunk(true);
          // The chunk was just skipped to find its end. Seeking back to its start lets
          // Dump3dmChunk read it again from its header, and the dump leaves the reader past the
          // chunk for the next loop.
          archive.Reader.SeekFromStart(currentFileOffset);

          using (var chunkLogger = new TextLog())
          {
            chunkLogger.IndentSize = 2;

            var success = archive.Reader.Dump3dmChunk(chunkLogger, 1);
            var chunkLines = chunkLogger.ToString();
            chunkLogger.ResetString();

            // A dump that names TCODE_ENDOFFILE is not parsed as a table, so the end-of-file
            // marker never turns into an audit entry.
            if (chunkLines.Length > 0 && !chunkLines.Contains("TCODE_ENDOFFILE"))
            {
              // Parse the chunk, which may also move reader cursor
              if (ArchiveInfo.ArchiveVersion >= 2)
              {
                ParseChunk(currentFileOffset, chunkLines, progress, cancelToken);
              }
              else
              {
                ParseChunkV1(currentFileOffset, chunkLines, progress, cancelToken);
              }
            }

            // Dump3dmChunk returns 0 when it could not walk the chunk. Going on would re-read from
            // an unknown position, so the walk stops there.
            if (success == 0)
              break;
          }
        }

        archive.Close();
      }

      if (cancelToken.IsCancellationRequested)
      {
        return 1;
      }

      // Fold duplicate user tables into a single entry: the survivor's SizeInBytes
      // is the sum of all blocks and its Children hold the rows of every block.
      CollapseModelUserDataTables();

      // Fill in the details of the object table records whose headers were gathered above.
      LoadDetailedDataForEntries(
        AuditEntries.FirstOrDefault(e => e.TCODE == File3dmTypeCodes.TCODE_OBJECT_TABLE)?.Children,
        progress,
        cancelToken);

      // Get the layer table
      var topTableEntry = AuditEntries.FirstOrDefault(e => e.ModelComponentType == ModelComponentType.Layer);

      // Attach the layer info from Rhino here
      if (topTableEntry?.Children != null)
      {
        // topTableEntry.Children are the layers !!
        for (int l = 0; l < topTableEntry.Children.Count; l++)
        {
          var child = topTableEntry.Children[l];
          // Children and Layers are matched by position, assuming the layer table's records come
          // in the same order File3dm enumerates AllLayers. Extra children beyond Layers.Count
          // keep their parsed values.
          if (l < Layers.Count && Layers[l] != null)
          {
            child.Id = Layers[l].Id; // set the Rhino layer ID here we got from 3dm file
            child.HasRhinoId = true;
            child.LayerIndex = Layers[l].Index; // set the Rhino layer index here we got from 3dm file
            child.Name = Layers[l].FullPath;
            child.IsHidden = Layers[l].Hidden;
            child.IsLocked = Layers[l].Locked;
          }
        }
      }

      // Attach ids for every other ID-bearing table we read in ReadArchiveInfo.
      if (ComponentIdsByTable != null)
      {
        foreach (var tableGroup in ComponentIdsByTable)
        {
          var componentType = tableGroup.Key;
          var ids = tableGroup.Value;
          if (ids == null || ids.Count == 0)
            continue;

          var topEntry = AuditEntries.FirstOrDefault(e => e.ModelComponentType == componentType);
          if (topEntry?.Children == null)
            continue;

          // Ids are matched by position. The loop stops at the shorter of the two lists, and an
          // empty id leaves the child's parsed id in place.
          for (int childIndex = 0; childIndex < topEntry.Children.Count && childIndex < ids.Count; childIndex++)
          {
            var child = topEntry.Children[childIndex];
            if (child == null)
              continue;

            // CollectManifestIds stores Guid.Empty for a slot with no component. Skipping it keeps
            // that child from claiming an id.
            if (ids[childIndex] == Guid.Empty)
              continue;

            child.Id = ids[childIndex];
            child.HasRhinoId = true;
          }
        }
      }

      // The jump from 69 to 70 marks the end of detail loading. 84 is reported after the RDK
      // contents, and the caller owns the rest of the bar.
      progress?.Report(70);

      // Attach the render contents and embedded files to the render development kit user-data record.
      AttachRdkContents(path);

      progress?.Report(84);
      return 0;
    }

    /// <summary>
    /// Finds every top-level user table entry (<c>File3dmTypeCodes.TCODE_USER_TABLE</c>) and folds
    /// every one beyond the first into the first: the survivor's <see cref="AuditEntry.SizeInBytes"/> grows
    /// by the duplicates' sizes and its Children list is extended with the duplicates'
    /// children. All other entries are removed from <see cref="AuditEntries"/>.
    /// </summary>
    private void CollapseModelUserDataTables()
    {
      if (AuditEntries == null) return;

      var userDataEntries = AuditEntries
        .Where(e => e != null && e.TCODE == File3dmTypeCodes.TCODE_USER_TABLE)
        .ToList();
      // With zero or one user table there is nothing to fold.
      if (userDataEntries.Count <= 1) return;

      var survivor = userDataEntries[0];
      if (survivor.Children == null)
        survivor.Children = new List<AuditEntry>();

      for (int i = 1; i < userDataEntries.Count; i++)
      {
        var duplicate = userDataEntries[i];
        survivor.SizeInBytes += duplicate.SizeInBytes;
        if (duplicate.Children != null)
          survivor.Children.AddRange(duplicate.Children);
        // Removing while looping is fine here because the loop walks the separate userDataEntries
        // snapshot, not AuditEntries.
        AuditEntries.Remove(duplicate);
      }
    }

    /// <summary>
    /// Reads the render materials, environments, textures and embedded files of the file with
    /// Rhino.FileIO.File3dm and adds them as children of the render development kit user-data record.
    /// </summary>
    private void AttachRdkContents(string filePath)
    {
      if (string.IsNullOrEmpty(filePath) || !System.IO.File.Exists(filePath))
        return;

      // 1. Find the user table container
      var rdkContainer = AuditEntries.FirstOrDefault(e => e != null && e.TCODE == File3dmTypeCodes.TCODE_USER_TABLE);
      // Render contents hang under the first user table record whose PluginId is the RDK plug-in
      // id. Without that record nothing is attached.
      if (rdkContainer?.Children == null)
        return;

      // 2. Locate the RDK record
      var rdkClassEntry = rdkContainer.Children.FirstOrDefault(c =>
        c?.PluginId == s_rdkPlugInId);
      if (rdkClassEntry == null)
        return;

      // 3. Read the file using File3dm
      using (var file3dm = File3dm.Read(filePath, (File3dm.TableTypeFilter)0x10000000u, File3dm.ObjectTypeFilter.None))
      {
        if (file3dm == null)
          return;

        if (rdkClassEntry.Children == null)
          rdkClassEntry.Children = new List<AuditEntry>();

        // Materials
        foreach (var mat in file3dm.RenderMaterials)
          AddRenderContentChild(rdkClassEntry, mat, RenderContentKind.Material, RenderMaterialKindTitle);

        // Environments
        foreach (var env in file3dm.RenderEnvironments)
          AddRenderContentChild(rdkClassEntry, env, RenderContentKind.Environment, RenderEnvironmentKindTitle);

        // Textures
        foreach (var tex in file3dm.RenderTextures)
          AddRenderContentChild(rdkClassEntry, tex, RenderContentKind.Texture, RenderTextureKindTitle);

        // Embedded Files
        foreach (var embedded in file3dm.EmbeddedFiles)
        {
          if (embedded == null) continue;

          var entry = AuditEntry.Create(0, 0);
          entry.Name = string.IsNullOrEmpty(embedded.Filename) ? EmbeddedFileUnknownTitle : embedded.Filename;
          entry.ReferencedFileName = embedded.Filename;
          // An embedded file's size is its compressed length, the bytes it takes up inside the
          // archive.
          entry.SizeInBytes = (long)embedded.CompressedLength;
          entry.ModelComponentType = ModelComponentType.EmbeddedFile;
          entry.HasDetailedData = true;
          rdkClassEntry.Children.Add(entry);
        }
      }
    }

    private static void AddRenderContentChild(AuditEntry parent, File3dmRenderContent content, RenderContentKind kind, string kindTitle)
    {
      if (content is null)
        return;

      var componentName = content.Name;
      var label = string.IsNullOrEmpty(componentName)
        ? kindTitle
        : $"{kindTitle}: {componentName}";

      var entry = AuditEntry.Create(0, 0);
      entry.Name = label;
      // A render content's size is the character length of its XML, which only approximates the
      // bytes it takes in the file. A null XML counts as 0.
      entry.SizeInBytes = content.XML(true)?.Length ?? 0;
      entry.ModelComponentType = ModelComponentType.RenderContent;
      entry.RenderContentKind = kind;
      // An empty content id leaves the entry's id unset rather than storing Guid.Empty.
      if (content.Id != Guid.Empty)
        entry.Id = content.Id;
      entry.HasDetailedData = true;
      parent.Children.Add(entry);
    }

    private static string EmbeddedFileUnknownTitle => Localization.LocalizeString("(unknown)", 3557);
    private static string RenderMaterialKindTitle => Localization.LocalizeString("Material", 3840);
    private static string RenderEnvironmentKindTitle => Localization.LocalizeString("Environment", 3841);
    private static string RenderTextureKindTitle => Localization.LocalizeString("Texture", 3842);

    /// <summary>
    /// Walks the records inside a freshly-opened table body, reading only their
    /// tcode + value-length and skipping each value via <see cref="BinaryArchiveReader.BeginRead3dmChunk"/>.
    /// Avoids the full <c>Dump3dmChunk</c> text-log capture for every record.
    /// Records are appended as leaf entries with <see cref="AuditEntry.HasDetailedData"/> = false;
    /// detail is filled in later by <see cref="LoadDetailedDataForEntries"/>.
    /// </summary>
    private void ReadTableRecordsMinimal(BinaryArchiveReader reader, AuditEntry tableEntry, IProgress<int> progress, long fileLengthBytes, ref int lastReportedProgress, CancellationToken cancelToken)
    {
      if (tableEntry == null || reader == null)
        return;

      tableEntry.Children = new List<AuditEntry>();

      while (!reader.AtEnd())
      {
        if (cancelToken.IsCancellationRequested)
          break;

        // Same 5 → 49 progress band as the cursor walk; this is the work that
        // lives inside a single top-level chunk and would otherwise stall the
        // bar on a multi-MB table body.
        var recordStart = reader.CurrentPosition;
        if (fileLengthBytes > 0)
        {
          // Uses the same 5 + offset*44/length mapping as the outer chunk walk, so both loops move
          // one bar forward. With lastReportedProgress shared by ref, a percent already reported
          // by either loop is not reported again.
          int interpolated = 5 + (int)((long)(recordStart * 44) / fileLengthBytes);
          if (interpolated > 49)
            interpolated = 49;
          if (interpolated != lastReportedProgress)
          {
            progress?.Report(interpolated);
            lastReportedProgress = interpolated;
          }
        }

        // A failed header read ends the walk quietly. The records read so far stay as the table's
        // children.
        if (!reader.BeginRead3dmChunk(out uint tcode, out long recordLength))
          break;

        // TCODE_ENDOFTABLE closes the table body. The caller then closes the table chunk itself,
        // so the reader must stop right here.
        if (tcode == File3dmTypeCodes.TCODE_ENDOFTABLE)
        {
          // End of this table body
          reader.EndRead3dmChunk(true);
          return;
        }

        var child = AuditEntry.Create(recordStart, tcode);
        child.SizeInBytes = recordLength;
        child.HasDetailedData = false;

        tableEntry.Children.Add(child);

        // Skip the value bytes; we don't need them for the audit size
        reader.EndRead3dmChunk(true);
      }
    }

    /// <summary>
    /// Fills in the details of a single entry that hasn't yet received them. Reads the entry's record
    /// via Dump3dmChunk at its <see cref="AuditEntry.FileOffset"/> and pulls the OpenNURBS class id,
    /// Rhino object id, layer index and user data out of the dump.
    /// </summary>
    public bool LoadDetailedDataForEntry(AuditEntry entry)
    {
      // Already-loaded entries return true without touching the file. A null entry returns false.
      if (entry == null || entry.HasDetailedData)
        return entry?.HasDetailedData ?? false;

      if (string.IsNullOrEmpty(FilePath) || !System.IO.File.Exists(FilePath))
        return false;

      using (var archive = new BinaryArchiveFile(FilePath, BinaryArchiveMode.Read3dm))
      {
        if (!archive.Open()) return false;
        // The start section has to be read before seeking, or the reader would not be in 3dm read
        // state for Dump3dmChunk.
        if (!archive.Reader.Read3dmStartSection(out _, out _)) { archive.Close(); return false; }
        if (!archive.Reader.SeekFromStart(entry.FileOffset)) { archive.Close(); return false; }

        using (var chunkLogger = new TextLog())
        {
          chunkLogger.IndentSize = 2;
          // A depth of 4 dumps deep enough to reach the class id, object uuid, layer index and
          // user-data sub-lines that the Find* helpers look for.
          var success = archive.Reader.Dump3dmChunk(chunkLogger, 4);
          if (success == 0)
          {
            archive.Close();
            return false;
          }
          var lines = chunkLogger.ToString();
          chunkLogger.ResetString();

          if (!string.IsNullOrEmpty(lines))
          {
            var recordLines = lines.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            string classId = FindOpenNURBSClassId(recordLines);
            entry.ObjectType = AuditEntry.ObjectTypeForOpennurbsId(classId);
            entry.Name = AuditEntry.TitleForOpennurbsId(classId);
            entry.Id = FindRhinoObjectUUID(recordLines);
            // HasRhinoId is set even when no uuid line was found and Id is Guid.Empty.
            // ParseRecords instead ties the flag to a non-empty id.
            entry.HasRhinoId = true;
            int layerIdx = FindLayerIndex(recordLines);
            // A missing layer line leaves the parsed LayerIndex unchanged instead of writing -1.
            if (layerIdx >= 0)
              entry.LayerIndex = layerIdx;
            AddUserDataChildren(entry, recordLines);
            entry.HasDetailedData = true;
          }
        }
        archive.Close();
      }

      return entry.HasDetailedData;
    }

    /// <summary>
    /// Bulk variant of <see cref="LoadDetailedDataForEntry"/>. Opens the archive once, sorts
    /// targets by file offset for a single forward pass, skips ones already populated, and
    /// reports progress mapped onto the 50 % → 69 % slice of the overall sweep.
    /// </summary>
    public void LoadDetailedDataForEntries(IEnumerable<AuditEntry> entries, IProgress<int> progress = null, CancellationToken cancelToken = default)
    {
      if (entries == null || string.IsNullOrEmpty(FilePath) || !System.IO.File.Exists(FilePath))
        return;

      var pending = entries
        .Where(e => e != null && !e.HasDetailedData && e.FileOffset != 0)
        .OrderBy(e => e.FileOffset)
        .ToList();
      if (pending.Count == 0)
        return;

      using (var archive = new BinaryArchiveFile(FilePath, BinaryArchiveMode.Read3dm))
      {
        if (!archive.Open()) return;
        if (!archive.Reader.Read3dmStartSection(out _, out _)) { archive.Close(); return; }

        int lastReported = -1;
        for (int i = 0; i < pending.Count; i++)
        {
          if (cancelToken.IsCancellationRequested)
            break;

          var entry = pending[i];
          // Map record index → 50..69 % band.
          int target = 50 + (int)((i + 1) * 19L / pending.Count);
          if (target > 69)
            target = 69;
          if (target != lastReported)
          {
            progress?.Report(target);
            lastReported = target;
          }

          // A failed seek skips only this entry. It keeps HasDetailedData false, so a later
          // single-entry load can try again.
          if (!archive.Reader.SeekFromStart(entry.FileOffset))
            continue;

          using (var chunkLogger = new TextLog())
          {
            chunkLogger.IndentSize = 2;
            if (archive.Reader.Dump3dmChunk(chunkLogger, 4) == 0)
              continue;

            var lines = chunkLogger.ToString();
            chunkLogger.ResetString();

            if (!string.IsNullOrEmpty(lines))
            {
              var recordLines = lines.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
              string classId = FindOpenNURBSClassId(recordLines);
              entry.ObjectType = AuditEntry.ObjectTypeForOpennurbsId(classId);
              entry.Name = AuditEntry.TitleForOpennurbsId(classId);
              entry.Id = FindRhinoObjectUUID(recordLines);
              entry.HasRhinoId = true;
              int layerIdx = FindLayerIndex(recordLines);
              if (layerIdx >= 0)
                entry.LayerIndex = layerIdx;
              AddUserDataChildren(entry, recordLines);
              entry.HasDetailedData = true;
            }
          }
        }

        archive.Close();
      }
    }

    public void FillInDetails(RhinoDoc openDoc, IProgress<Guid> updated, CancellationToken token)
    {
      if (AuditEntries == null)
        return;

      // The flag is cleared before any early return, so a call that changes nothing never reports
      // a stale change.
      LayerOrganizationChanged = false;

      if (string.IsNullOrEmpty(FilePath) || !System.IO.File.Exists(FilePath))
        return;

      // When the audited document is open, objects are read from the document
      // and only the component tables are read from the file.
      bool liveDocumentBacked = openDoc != null;

      // With the document open, objects come from the document, so only the component tables
      // selected by ComponentDetailTables are read. Otherwise the whole file is read to reach
      // object attributes and geometry.
      File3dm file = liveDocumentBacked
        ? File3dm.Read(FilePath, ComponentDetailTables, File3dm.ObjectTypeFilter.None)
        : File3dm.Read(FilePath);
      if (file == null)
        return;

      using (file)
      {
        // Track whether live resolution corrected any object's layer assignment.
        // The synthetic layer tree built by GetObjectTableOrganizedByLayer caches
        // off this layout.
        bool layerAssignmentCorrected = false;

        foreach (AuditEntry entry in AuditEntries)
        {
          if (token.IsCancellationRequested)
            return;

          if (entry?.Children is null)
            continue;

          bool entryLayerReconciled = false;
          switch (entry.TCODE)
          {
            // Layer rows were already filled from Layers in Audit3dm File. Going over them again
            // would overwrite the full path names with short ones.
            case File3dmTypeCodes.TCODE_LAYER_TABLE:
              // Layer rows are filled in from the layer table read in ReadArchiveInfo.
              continue;

            case File3dmTypeCodes.TCODE_PROPERTIES_TABLE:
            case File3dmTypeCodes.TCODE_SETTINGS_TABLE:
            case File3dmTypeCodes.TCODE_USER_TABLE:
            case File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_TABLE:
            case File3dmTypeCodes.TCODE_TEXTURE_MAPPING_TABLE:
            case File3dmTypeCodes.TCODE_HISTORYRECORD_TABLE:
              continue;

            case File3dmTypeCodes.TCODE_OBJECT_TABLE:
              // Both variants record whether any layer index was corrected.
              entryLayerReconciled = liveDocumentBacked
                ? FillObjectTableFromDoc(openDoc, entry.Children, updated, token)
                : FillObjectTableFromFile(file, entry.Children, updated, token);
              if (entryLayerReconciled)
                layerAssignmentCorrected = true;
              continue;

            case File3dmTypeCodes.TCODE_MATERIAL_TABLE: // Materials
              FillByIndex(entry.Children,
                i => DetailsOf(file.AllMaterials.FindIndex(i)),
                updated, token);
              break;

            case File3dmTypeCodes.TCODE_LINETYPE_TABLE: // Linetypes
              FillByIndex(entry.Children,
                i => DetailsOf(file.AllLinetypes.FindIndex(i)),
                updated, token);
              break;

            case File3dmTypeCodes.TCODE_GROUP_TABLE: // Groups
              FillByIndex(entry.Children,
                i => DetailsOf(file.AllGroups.FindIndex(i)),
                updated, token);
              break;

            case File3dmTypeCodes.TCODE_DIMSTYLE_TABLE: // Dimension styles
              FillByIndex(entry.Children,
                i => DetailsOf(file.AllDimStyles.FindIndex(i)),
                updated, token);
              break;

            case File3dmTypeCodes.TCODE_HATCHPATTERN_TABLE: // Hatch patterns
              FillByIndex(entry.Children,
                i => DetailsOf(file.AllHatchPatterns.FindIndex(i)),
                updated, token);
              break;

            case File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_TABLE: // Instance definitions
              IList<InstanceDefinitionGeometry> idefList = file.AllInstanceDefinitions;
              // Instance definitions are indexed straight into the list. An index out of range
              // throws, which FillByIndex catches.
              FillByIndex(entry.Children,
                i => DetailsOf(idefList[i]),
                updated, token);
              break;

            case 0x10000028u: // Section styles
              FillByIndex(entry.Children,
                i => DetailsOf(file.Manifest.FindIndex(i, ModelComponentType.SectionStyle)),
                updated, token);
              break;

            case File3dmTypeCodes.TCODE_BITMAP_TABLE: // Bitmaps
              FillByIndex(entry.Children,
                i => DetailsOf(file.Manifest.FindIndex(i, ModelComponentType.Image)),
                updated, token);
              break;

            case File3dmTypeCodes.TCODE_LIGHT_TABLE: // Lights
              FillByIndex(entry.Children,
                i => DetailsOf(file.Manifest.FindIndex(i, ModelComponentType.RenderLight)),
                updated, token);
              break;

            case 0x10000027u: // Post effects
              FillByIndex(entry.Children,
                i => DetailsOf(file.Manifest.FindIndex(i, ModelComponentType.PostEffect)),
                updated, token);
              break;

            // This table is filled through the manifest by the component type number given here.
            case 0x10000029u:
              FillByIndex(entry.Children,
                i => DetailsOf(file.Manifest.FindIndex(i, (ModelComponentType)19)),
                updated, token);
              break;

            // Tables with no matching branch keep the names from parsing.
            default:
              continue;
          }
        }

        // The flag is set only if the loop was not cancelled, because cancellation returns before
        // reaching this line.
        if (layerAssignmentCorrected)
        {
          LayerOrganizationChanged = true;
        }
      }
    }

    /// <summary>
    /// Counts the objects with invalid geometry in the document. Normal, locked and hidden
    /// objects are counted; reference, instance definition and deleted objects, lights and
    /// grips are not.
    /// </summary>
    public int CountInvalidObjects(RhinoDoc doc)
    {
      if (doc is null)
        return 0;

      // Reference, instance definition and deleted objects, lights and grips are left out of the
      // count.
      var settings = new ObjectEnumeratorSettings
      {
        NormalObjects = true,
        LockedObjects = true,
        HiddenObjects = true,
        ReferenceObjects = false,
        IdefObjects = false,
        DeletedObjects = false,
        IncludeLights = false,
        IncludeGrips = false,
      };

      int invalid = 0;
      foreach (var obj in doc.Objects.GetObjectList(settings))
      {
        // Null geometry counts as valid through IsValidGeometry, so an object with no geometry
        // never raises the count.
        if (!IsValidGeometry(obj?.Geometry))
          invalid++;
      }

      return invalid;
    }

    private bool FillObjectTableFromDoc(RhinoDoc doc, List<AuditEntry> children,
                                        IProgress<Guid> updated, CancellationToken token)
    {
      // Reset render-material index + per-call state cache - this method may be called
      // multiple times so the caches need a clean slate each entry.
      m_objectIdsByRenderMaterialId = new Dictionary<Guid, HashSet<Guid>>();
      var layerStateCache = new Dictionary<int, (bool hidden, bool locked)>();

      (bool hidden, bool locked) ResolveLayerStateCached(int layerIndex)
      {
        if (!layerStateCache.TryGetValue(layerIndex, out var state))
        {
          state = LayerState.ResolveLayer(doc, layerIndex);
          layerStateCache[layerIndex] = state;
        }
        return state;
      }

      // Map the document's layer indices onto the file's layer indices through the layer ids.
      var fileLayerIndexById = new Dictionary<Guid, int>();
      // Document and file layer indices can differ once layers are added or deleted, so objects
      // are mapped through the layer Guid. This assumes ReadArchiveInfo has already filled Layers.
      foreach (var layerInfo in Layers)
      {
        if (layerInfo != null)
          fileLayerIndexById[layerInfo.Id] = layerInfo.Index;
      }

      var docLayerIdByIndex = new Dictionary<int, Guid>();
      foreach (var layer in doc.Layers)
      {
        // Deleted layers are left out so their index can't map an object to a layer that no longer
        // exists.
        if (layer != null && !layer.IsDeleted)
          docLayerIdByIndex[layer.Index] = layer.Id;
      }

      bool reconciled = false;
      foreach (var child in children)
      {
        if (token.IsCancellationRequested)
          return reconciled;
        if (child is null || child.Id == Guid.Empty)
          continue;

        var rhinoObject = doc.Objects.FindId(child.Id);
        if (rhinoObject is null)
          continue;

        IndexObjectRenderMaterials(rhinoObject);

        // A detail view shows its descriptive title instead of the object name.
        string name = rhinoObject is DetailViewObject detailView
          ? detailView.DescriptiveTitle
          : rhinoObject.Attributes?.Name;

        int layerIndexForLookup = rhinoObject.Attributes?.LayerIndex ?? -1;
        var layerState = ResolveLayerStateCached(layerIndexForLookup);
        // Visible already reflects the layer state in the document, so only locked is merged with
        // the resolved layer state.
        bool hidden = !rhinoObject.Visible;
        bool locked = rhinoObject.IsLocked || layerState.locked;

        UpdateEntry(child, name,
          isValid: IsValidGeometry(rhinoObject.Geometry),
          isHidden: hidden,
          isLocked: locked,
          updated: updated);

        int docLayerIndex = rhinoObject.Attributes?.LayerIndex ?? -1;
        int fileLayerIndex = -1;
        if (docLayerIndex >= 0
            && docLayerIdByIndex.TryGetValue(docLayerIndex, out Guid layerId)
            && fileLayerIndexById.TryGetValue(layerId, out int mappedIndex))
        {
          fileLayerIndex = mappedIndex;
        }

        // An object whose layer can't be mapped keeps its parsed index. Only a real mismatch
        // counts as a correction.
        if (fileLayerIndex >= 0 && fileLayerIndex != child.LayerIndex)
        {
          child.LayerIndex = fileLayerIndex;
          reconciled = true;
        }
      }
      return reconciled;
    }

    private bool FillObjectTableFromFile(File3dm file, List<AuditEntry> children,
                                         IProgress<Guid> updated, CancellationToken token)
    {
      var layerStateCache = new Dictionary<int, (bool hidden, bool locked)>();

      (bool hidden, bool locked) ResolveLayerStateCached(int layerIndex)
      {
        if (!layerStateCache.TryGetValue(layerIndex, out var state))
        {
          state = LayerState.ResolveLayer(file, layerIndex);
          layerStateCache[layerIndex] = state;
        }
        return state;
      }

      bool reconciled = false;
      foreach (var child in children)
      {
        if (token.IsCancellationRequested)
          return reconciled;
        if (child is null || child.Id == Guid.Empty)
          continue;

        var rhinoObject = file.Objects.FindId(child.Id);
        if (rhinoObject is null)
          continue;

        var rawMode = rhinoObject.Attributes?.Mode ?? ObjectMode.Normal;
        int layerIndexForLookup = rhinoObject.Attributes?.LayerIndex ?? -1;
        var (layerHidden, layerLocked) = ResolveLayerStateCached(layerIndexForLookup);

        // The file has no live Visible flag, so hidden and locked combine the object's own mode
        // with its layer's state.
        bool hidden = rawMode == ObjectMode.Hidden || layerHidden;
        bool locked = rawMode == ObjectMode.Locked || layerLocked;

        UpdateEntry(child, rhinoObject.Attributes?.Name,
          isValid: IsValidGeometry(rhinoObject.Geometry),
          isHidden: hidden,
          isLocked: locked,
          updated: updated);

        int fileLayerIndex = rhinoObject.Attributes?.LayerIndex ?? -1;
        // An object whose layer attribute is negative keeps its parsed index.
        if (fileLayerIndex >= 0 && fileLayerIndex != child.LayerIndex)
        {
          child.LayerIndex = fileLayerIndex;
          reconciled = true;
        }
      }
      return reconciled;
    }

    #region Filldown Helpers

    /// <summary>
    /// Populates entry.Name / IsValid / IsHidden / IsLocked from a details provider.
    /// Throws inside the provider are swallowed so a single bad child does not abort the whole fill.
    /// </summary>
    private static void FillByIndex(List<AuditEntry> children, Func<int, (string name, bool isValid)> detailsAt,
                                    IProgress<Guid> updated, CancellationToken token)
    {
      for (int i = 0; i < children.Count; i++)
      {
        if (token.IsCancellationRequested)
          return;

        var entry = children[i];
        if (entry is null)
          continue;

        string name = null;
        bool isValid = true;
        try
        {
          (name, isValid) = detailsAt(i);
        }
        catch { /* fall through with defaults */ }

        // Components never carry hidden or locked here, so both are passed as false and any
        // earlier value is cleared.
        UpdateEntry(entry, name, isValid, false, false, updated);
      }
    }

    /// <summary>
    /// Reads (Name, IsValid) off any non-geometry document component. Defaults to (null, true)
    /// when component is null so caller can pass FindIndex results directly.
    /// </summary>
    private static (string name, bool isValid) DetailsOf(ModelComponent component)
    {
      if (component is null)
        return (null, true);

      bool isValid = true;
      // A throwing IsValid counts as valid, so a component that can't be checked is not flagged.
      try { isValid = component.IsValid; } catch { }

      return (component.Name, isValid);
    }

    /// <summary>True if geometry is null or reported valid by its own IsValid.</summary>
    private static bool IsValidGeometry(GeometryBase geometry)
    {
      if (geometry is null)
        return true;

      // As with components, geometry whose IsValid throws is not flagged as invalid.
      try { return geometry.IsValid; }
      catch { return true; }
    }

    /// <summary>
    /// Writes incoming values onto entry only where they differ from current, then notifies
    /// via updated only if anything actually changed.
    /// </summary>
    private static void UpdateEntry(AuditEntry entry, string name, bool isValid, bool isHidden, bool isLocked, IProgress<Guid> updated)
    {
      if (entry is null)
        return;

      bool changed = false;

      // An empty name never wipes out a name already set, such as a class title from parsing.
      if (!string.IsNullOrEmpty(name) && entry.Name != name)
      {
        entry.Name = name;
        changed = true;
      }
      if (entry.IsValid != isValid)
      {
        entry.IsValid = isValid;
        changed = true;
      }
      if (entry.IsHidden != isHidden)
      {
        entry.IsHidden = isHidden;
        changed = true;
      }
      if (entry.IsLocked != isLocked)
      {
        entry.IsLocked = isLocked;
        changed = true;
      }

      // The entry's Id is reported so listeners can refresh that one row. An entry with no id
      // reports Guid.Empty.
      if (changed && updated != null)
        updated.Report(entry.Id);
    }
    #endregion

    #region Parse Helpers

    private bool ReadArchiveInfo()
    {
      // The method never sets success, so it always returns false. Callers ignore the result.
      bool success = false;

      if (string.IsNullOrEmpty(FilePath))
        return false;

      // Archive information
      File3dm.ReadApplicationData(FilePath, out string appName, out string appUrl, out string appNotes);
      int archiveVersion = File3dm.ReadArchiveVersion(FilePath);
      string notes = File3dm.ReadNotes(FilePath);
      File3dm.ReadRevisionHistory(FilePath, out string createdBy, out string lastEditedBy, out int revision, out DateTime createdOn, out DateTime lastEditedOn);
      // These come from a background pass that runs earlier. Until it finishes they are null and
      // -1, and the info keeps those values.
      string auditCommandSummary = PreComputedAuditCommandSummary;
      int invalidObjectCount = PreComputedInvalidObjectCount;

      if (string.IsNullOrEmpty(createdBy))
        createdBy = "unknown";

      // Save the info into the archive info class
      ArchiveInfo = new AuditArchiveInfo()
      {
        AppName = appName,
        AppURL = appUrl,
        AppDetails = appNotes,
        ArchiveVersion = archiveVersion,
        Notes = notes,
        CreatedOn = createdOn,
        CreatedBy = createdBy,
        LastEditedOn = lastEditedOn,
        LastEditedBy = lastEditedBy,
        Revision = revision,
        SerializedSizeInBytes = 0,
        LegacyAuditSizeInBytes = 0,
        AuditSizeInBytes = 0,
        AuditCommandSummary = auditCommandSummary,
        InvalidObjectCount = invalidObjectCount,
      };

      // Update size
      if (!string.IsNullOrEmpty(FilePath) && System.IO.File.Exists(FilePath))
      {
        var info = new System.IO.FileInfo(FilePath);
        // The byte count is capped at uint.MaxValue, so files of 4 GiB or more show the cap.
        ArchiveInfo.SerializedSizeInBytes = (uint)Math.Min(info.Length, uint.MaxValue);
      }

      // Read the layer, plug-in and component tables in one File3dm read pass.
      var layersList = new List<LayerLite>();
      var plugList = new List<File3dmPlugInDetails>();
      using (var file = File3dm.Read(FilePath, (File3dm.TableTypeFilter)0x2B9C4u, File3dm.ObjectTypeFilter.None))
      {
        if (file == null)
          return success;

        foreach (var l in file.AllLayers)
        {
          if (l == null) continue;
          var info = new LayerLite
          {
            Id = l.Id,
            Index = l.Index,
            FullPath = l.FullPath,
            Name = l.Name,
          };
          layersList.Add(info);
        }
        Layers = layersList;

        // Layer state is resolved after Layers is complete, because hidden and locked may depend
        // on the parent layers.
        foreach (var layer in layersList)
        {
          if (layer == null) continue;
          var (hidden, locked) = LayerState.ResolveLayer(file, layer.Index);
          layer.Hidden = hidden;
          layer.Locked = locked;
        }

        foreach (var plugInInfo in file.Settings.LoadedPlugIns().ToList())
        {
          if (plugInInfo == null) continue;
          plugList.Add(plugInInfo);
        }
        // LoadedPlugins must be set before the chunk walk. ParseChunk and ParseRecords look up
        // plug-in names in it.
        LoadedPlugins = plugList;

        // Snapshot IDs from component tables while the file is still open.
        // Must happen before the using-block disposes the file.
        ComponentIdsByTable = new Dictionary<ModelComponentType, List<Guid>>
        {
          [ModelComponentType.Group] = SafeCollect(() =>
          {
            var table = file.AllGroups;
            // A null table element becomes Guid.Empty, which keeps the list aligned by position
            // with the table's records.
            return table?.Select(g => (g?.Id).GetValueOrDefault()).ToList();
          }),
          [ModelComponentType.HatchPattern] = SafeCollect(() =>
          {
            var table = file.AllHatchPatterns;
            return table?.Select(h => (h?.Id).GetValueOrDefault()).ToList();
          }),
          [ModelComponentType.LinePattern] = SafeCollect(() =>
          {
            var table = file.AllLinetypes;
            return table?.Select(l => (l?.Id).GetValueOrDefault()).ToList();
          }),
          [ModelComponentType.DimStyle] = SafeCollect(() =>
          {
            var table = file.AllDimStyles;
            return table?.Select(d => (d?.Id).GetValueOrDefault()).ToList();
          }),
          [ModelComponentType.InstanceDefinition] = SafeCollect(() =>
          {
            var table = file.AllInstanceDefinitions;
            return table?.Select(i => (i?.Id).GetValueOrDefault()).ToList();
          }),
          [ModelComponentType.RenderLight] = SafeCollect(
            () => CollectManifestIds(file, ModelComponentType.RenderLight)),
          [ModelComponentType.SectionStyle] = SafeCollect(
            () => CollectManifestIds(file, ModelComponentType.SectionStyle)),
        };
      }

      return success;
    }

    /// <summary>
    /// Parses the Binary Archive line entries as read from the 3dm file that are an encapsulated Chunk entry.
    /// We expect the chunk to be a table, or a record inside a table
    /// </summary>
    private ulong ParseChunk(ulong fileOffset, string chunkLines, IProgress<int> progress, CancellationToken cancelToken)
    {
      // Split our text, and pull out each line
      var chunkLinesArr = chunkLines.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);

      // Is this chunk a prob table, TCODE_PROPERTIES_TABLE or a settings table, TCODE_SETTINGS_TABLE or normal table TCODE_..._TABLE
      AuditEntry entry = null;
      for (int l = 0; l < chunkLinesArr.Length; l++)
      {
        var line = chunkLinesArr[l];
        var match = System.Text.RegularExpressions.Regex.Match(line, @"TCODE_(\w+)_TABLE:");
        if (match.Success)
        {
          // Only the part before the colon is parsed, for example "TCODE_LAYER_TABLE" out of
          // "TCODE_LAYER_TABLE: length = 120 bytes".
          if (TcodeParser.TryParse(match.Value.Split(':')[0], out uint tcId))
          {
            // Need to record that we hit an start of a table here, but not attributes it below
            entry = AuditEntry.Create(fileOffset, tcId);
          }
          entry.IsTable = true;

          // Record the file offset and an empty child list for later expansion
          entry.FileOffset = fileOffset;
          entry.Children = new List<AuditEntry>();

          // Record the size in bytes of the table
          entry.SizeInBytes = SizeFromEntryString(line);

          // User-data tables: pull the table's GUID out of this chunk's text dump
          // and seed PluginId so the records inside can resolve their plug-in.
          if (entry.TCODE == File3dmTypeCodes.TCODE_USER_TABLE)
          {
            Guid id = FindUserTableId(chunkLinesArr);
            entry.Id = id;
            entry.PluginId = id;
            string tableName = FindPluginNameForId(id);
            if (!string.IsNullOrEmpty(tableName))
              entry.PluginName = tableName;
          }

          // Add this entry to the list for later matching
          this.AuditEntries.Add(entry);

          // Only the first table line counts. Later matches in the same dump are nested records.
          break;
        }
      }

      // Parse out the named table items
      if (entry.TCODE == File3dmTypeCodes.TCODE_PROPERTIES_TABLE)
      {
        ParseTable(fileOffset, entry, TcodeParser.MatchablePropertiesTcodes, chunkLinesArr);
      }

      if (entry.TCODE == File3dmTypeCodes.TCODE_SETTINGS_TABLE)
      {
        ParseTable(fileOffset, entry, TcodeParser.MatchableSettingsTcodes, chunkLinesArr);
      }

      // Parse out the child record items and attributes
      ParseRecords(fileOffset, entry, TcodeParser.MatchableRecordTcodes, chunkLinesArr);

      return fileOffset;
    }

    /// <summary>
    /// Older 3dm files don't have tables. So you need to read all the chunks and treat them
    /// as tables and record items.
    /// </summary>
    private ulong ParseChunkV1(ulong currentOffset, string chunkLines, IProgress<int> progress, CancellationToken cancelToken)
    {
      var archiveLinesArr = chunkLines.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);

      for (int l = 0; l < archiveLinesArr.Length; l++)
      {
        var line = archiveLinesArr[l];

        // The ":" suffix keeps a tcode from matching a longer tcode name that starts with the same
        // text.
        var foundEntry = TcodeParser.MatchableTcodesV1.FirstOrDefault(tc => line.Contains(tc + ":"));

        if (!string.IsNullOrEmpty(foundEntry))
        {
          // Length will be > 0 if the record has data
          AuditEntry auditEntry = null;
          if (TcodeParser.TryParse(foundEntry, out uint id))
          {
            auditEntry = AuditEntry.Create(currentOffset, id);
            auditEntry.Name = TcodeParser.TitleForTcode(id); // v1 content is just the chunk variables
            auditEntry.FileOffset = currentOffset;
            auditEntry.SizeInBytes = SizeFromEntryString(line);

            // Zero-length chunks and lines with no length are left out, because they add nothing
            // to the size audit.
            if (auditEntry != null && auditEntry.SizeInBytes > 0)
            {
              this.AuditEntries.Add(auditEntry);
            }
          }
        }
      }
      return currentOffset;
    }

    /// <summary>
    /// Appends the Rhino version found in the archive's comment block to the application name.
    /// </summary>
    private void ParseCommentBlock(string comment_block)
    {
      if (string.IsNullOrEmpty(comment_block))
        return;

      // Get just the Rhino header info
      string rhinoInfoLine = comment_block.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(l => l.IndexOf("Rhino", StringComparison.OrdinalIgnoreCase) >= 0 || !(l.IndexOf("Rhinoceros", StringComparison.OrdinalIgnoreCase) < 0));

      if (!string.IsNullOrEmpty(rhinoInfoLine))
      {
        // Go for the simplest path assuming there is a XX.YY.ZZ.AA format...
        Match timestampRegex = Regex.Match(rhinoInfoLine, @"\b(\d+)\.(\d+)\.\d+\.\d+\b");

        Match versionRegex = Regex.Match(rhinoInfoLine, @"\b(\d+)\.(\d+)\b");
        if (timestampRegex.Success && ArchiveInfo != null)
        {
          int.TryParse(timestampRegex.Groups[1].Value, out int major);
          int.TryParse(timestampRegex.Groups[2].Value, out int minor);
          ArchiveInfo.AppName = ArchiveInfo.AppName + " (" + major.ToString() + "." + minor.ToString() + ")";
        }

        // At least get the Rhino version XX.YY
        if (!timestampRegex.Success && versionRegex.Success && ArchiveInfo != null)
        {
          int.TryParse(versionRegex.Groups[1].Value, out int major);
          int.TryParse(versionRegex.Groups[2].Value, out int minor);
          ArchiveInfo.AppName = ArchiveInfo.AppName + " (" + major.ToString() + "." + minor.ToString() + ")";
        }
      }
    }

    /// <summary>
    /// Loads child lines of property and setting tables - not the tables themselves.
    /// </summary>
    private void ParseTable(ulong fileOffset, AuditEntry tableEntry, List<string> matchList, string[] lines)
    {
      for (int i = 0; i < lines.Length; i++)
      {
        var line = lines[i];
        var foundRecord = matchList.FirstOrDefault(tc => line.Contains(tc + ":"));

        if (!string.IsNullOrEmpty(foundRecord))
        {
          // A name that fails to parse leaves recordTcode at 0, but the entry is still kept if it
          // has a size.
          TcodeParser.TryParse(foundRecord, out uint recordTcode);
          var itemEntry = AuditEntry.Create(fileOffset, recordTcode);
          itemEntry.SizeInBytes = SizeFromEntryString(line);
          if (itemEntry.SizeInBytes > 0)
          {
            // Add this entry to the list for later matching
            tableEntry.Children.Add(itemEntry);
          }
        }
      }
    }

    /// <summary>
    /// Loads the records of a table from its text dump, together with the class id, object id,
    /// layer index and user data found in each record's indented sub-lines.
    /// </summary>
    private void ParseRecords(ulong fileOffset, AuditEntry tableEntry, List<string> matchList, string[] lines)
    {
      for (int i = 0; i < lines.Length; i++)
      {
        var line = lines[i];
        var foundRecord = matchList.FirstOrDefault(tc => line.Contains(tc + ":"));
        if (string.IsNullOrEmpty(foundRecord))
          continue;

        AuditEntry recordEntry = null;
        if (TcodeParser.TryParse(foundRecord, out uint recordTcode))
          recordEntry = AuditEntry.Create(fileOffset, recordTcode);
        recordEntry.SizeInBytes = SizeFromEntryString(line);

        // User records take their plug-in from the nearest user table id above them,
        // falling back to the table's own plug-in.
        if (tableEntry.TCODE == File3dmTypeCodes.TCODE_USER_TABLE && recordTcode == File3dmTypeCodes.TCODE_USER_RECORD)
        {
          // A user table dump may hold several tables. The nearest id above the record ties it to
          // the right plug-in.
          Guid pluginId = FindMostRecentUserTableId(lines, i);
          if (pluginId == Guid.Empty)
            pluginId = tableEntry.PluginId;
          recordEntry.PluginId = pluginId;
          string pluginName = FindPluginNameForId(pluginId);
          if (!string.IsNullOrEmpty(pluginName))
          {
            recordEntry.Name = pluginName;
            recordEntry.PluginName = pluginName;
          }
        }

        // The record's detail lines are its more-indented lines up to the next sibling. Without
        // them the entry keeps its plug-in name.
        var recordLines = ExtractRecordLines(lines, i, line);
        if (recordLines.Length != 0)
        {
          string classId = FindOpenNURBSClassId(recordLines);
          recordEntry.ObjectType = AuditEntry.ObjectTypeForOpennurbsId(classId);
          // This overwrites any plug-in name set above for user records. PluginName still keeps
          // it.
          recordEntry.Name = AuditEntry.TitleForOpennurbsId(classId);
          recordEntry.Id = FindRhinoObjectUUID(recordLines);
          recordEntry.HasRhinoId = recordEntry.Id != Guid.Empty;
          int layerIdx = FindLayerIndex(recordLines);
          if (layerIdx >= 0)
            recordEntry.LayerIndex = layerIdx;
          AddUserDataChildren(recordEntry, recordLines);
        }

        // Records with zero length are left out of the size audit.
        if (recordEntry != null && recordEntry.SizeInBytes > 0)
          tableEntry.Children.Add(recordEntry);
      }
    }

    /// <summary>
    /// Returns the lines following the record line up to the next blank line or the next line
    /// indented like the record line; empty when no such end is found.
    /// </summary>
    private static string[] ExtractRecordLines(string[] lines, int startIndex, string recordLine)
    {
      int endIndex = -1;
      // A line with the same indent as the record starts the next sibling, which ends this
      // record's block.
      int recordIndent = recordLine.TakeWhile(char.IsWhiteSpace).Count();
      for (int i = startIndex + 1; i < lines.Length; i++)
      {
        var line = lines[i];
        if (string.IsNullOrWhiteSpace(line) || line.TakeWhile(char.IsWhiteSpace).Count() == recordIndent)
        {
          endIndex = i;
          break;
        }
      }

      // A record at the end of the dump has no closing line and yields no sub-lines.
      if (endIndex > startIndex + 1)
        return lines.Skip(startIndex + 1).Take(endIndex - (startIndex + 1)).ToArray();

      return Array.Empty<string>();
    }

    private long SizeFromEntryString(string entry)
    {
      // This matches dump text such as "length = 1024 bytes" and returns 1024. A line without it
      // counts as 0 bytes.
      var match = Regex.Match(entry, @"length\s*=\s*(\d+)\s*bytes");
      if (match.Success && long.TryParse(match.Groups[1].Value, out long size))
        return size;
      return 0;
    }

    private string FindOpenNURBSClassId(string[] lines)
    {
      string classId = string.Empty;
      foreach (var line in lines)
      {
        if (!line.Contains("OpenNURBS class id = "))
          continue;

        // The class id is the text inside the first pair of parentheses after " (" on the class-id
        // line.
        var parts = line.Split(new[] { " (" }, StringSplitOptions.None);
        if (parts.Length > 1)
        {
          int close = parts[1].IndexOf(')');
          if (close > 0)
          {
            classId = parts[1].Substring(0, close);
            break;
          }
        }
      }
      return classId;
    }

    private static List<Guid> CollectManifestIds(File3dm file, ModelComponentType type)
    {
      var ids = new List<Guid>();
      if (file?.Manifest == null)
        return ids;

      // The loop runs up to the active count, assuming active components take indices 0 to
      // count-1. Index gaps come out as Guid.Empty.
      int count = file.Manifest.ActiveObjectCount(type);
      for (int i = 0; i < count; i++)
      {
        var component = file.Manifest.FindIndex(i, type);
        ids.Add(component != null ? component.Id : Guid.Empty);
      }
      return ids;
    }

    private static List<Guid> SafeCollect(Func<List<Guid>> collector)
    {
      try
      {
        // A collector that throws or returns null gives an empty list, so one table can't stop the
        // others from being collected.
        return collector() ?? new List<Guid>();
      }
      catch (Exception ex)
      {
        RhinoApp.WriteLine("Audit3dmFile: ID collection failed: {0}", ex.Message);
        return new List<Guid>();
      }
    }

    private Guid FindRhinoObjectUUID(string[] lines)
    {
      foreach (var line in lines)
      {
        if (line.Contains("Rhino object uuid: ")
            && Guid.TryParse(line.Substring(line.IndexOf("Rhino object uuid:") + "Rhino object uuid:".Length).Trim(), out Guid id))
          return id;
      }
      return Guid.Empty;
    }

    private Guid FindUserTableId(string[] lines)
    {
      foreach (var line in lines)
      {
        if (line.Contains("User table id = ")
            && Guid.TryParse(line.Substring(line.IndexOf("User table id = ") + "User table id = ".Length).Trim(), out Guid id))
          return id;
      }
      return Guid.Empty;
    }

    private static Guid FindMostRecentUserTableId(string[] lines, int startIndex)
    {
      for (int i = startIndex - 1; i >= 0; i--)
      {
        int index = lines[i].IndexOf("User table id = ", StringComparison.Ordinal);
        if (index >= 0 && Guid.TryParse(lines[i].Substring(index + "User table id = ".Length).Trim(), out Guid id))
          return id;
      }
      return Guid.Empty;
    }

    private int FindLayerIndex(string[] lines)
    {
      foreach (var line in lines)
      {
        if (line.Contains("layer index: ")
            && int.TryParse(line.Substring(line.IndexOf("layer index:") + "layer index:".Length).Trim(), out int layerIndex))
          return layerIndex;
      }
      return -1;
    }

    private string FindPluginNameForId(Guid id)
    {
      if (LoadedPlugins != null)
      {
        var plugIn = LoadedPlugins.FirstOrDefault(p => p.Id == id);
        if (plugIn != null)
          return plugIn.Name;
      }
      return string.Empty;
    }

    /// <summary>
    /// Collects the user data blocks of a record: each TCODE_OPENNURBS_CLASS_USERDATA line starts a
    /// block whose class id, class name, item id and plug-in id are read from the lines that follow.
    /// </summary>
    private List<ObjectUserDataInfo> ParseObjectUserData(string[] lines)
    {
      var userDataInfos = new List<ObjectUserDataInfo>();
      if (lines == null || lines.Length == 0)
        return userDataInfos;

      ObjectUserDataInfo current = null;
      foreach (var line in lines)
      {
        if (line.Contains("TCODE_OPENNURBS_CLASS_USERDATA:"))
        {
          if (current != null)
            userDataInfos.Add(current);
          // Each USERDATA line closes the block before it, so the sub-lines that follow belong to
          // the newest block.
          current = new ObjectUserDataInfo { SizeInBytes = SizeFromEntryString(line) };
          continue;
        }

        if (current == null)
          continue;

        int index = line.IndexOf("UserData class id = ", StringComparison.Ordinal);
        if (index >= 0)
        {
          string value = line.Substring(index + "UserData class id = ".Length).Trim();
          int space = value.IndexOf(' ');
          // The class id is the first token. The class name, if any, comes from the text between
          // the first "(" and the last ")".
          if (Guid.TryParse(space > 0 ? value.Substring(0, space) : value, out Guid classId))
            current.ClassId = classId;

          int open = value.IndexOf('(');
          int close = value.LastIndexOf(')');
          if (open >= 0 && close > open)
            current.ClassName = value.Substring(open + 1, close - open - 1);
          continue;
        }

        index = line.IndexOf("UserData item id = ", StringComparison.Ordinal);
        if (index >= 0)
        {
          if (Guid.TryParse(line.Substring(index + "UserData item id = ".Length).Trim(), out Guid itemId))
            current.ItemId = itemId;
          continue;
        }

        index = line.IndexOf("UserData app plug-in id = ", StringComparison.Ordinal);
        if (index >= 0 && Guid.TryParse(line.Substring(index + "UserData app plug-in id = ".Length).Trim(), out Guid pluginId))
          current.PluginId = pluginId;
      }

      if (current != null)
        userDataInfos.Add(current);

      return userDataInfos;
    }

    private string ResolveUserDataPluginName(Guid pluginId, string className)
    {
      string pluginName = FindPluginNameForId(pluginId);
      if (!string.IsNullOrEmpty(pluginName))
        return pluginName;

      // Data from these built-in ids is named by its class. A user-string list counts as UserText
      // and anything else as UserData.
      if (s_builtInApplicationIds.Contains(pluginId))
      {
        if (className == "ON_UserStringList")
          return Localization.LocalizeString("Rhino UserText", 3836);
        return Localization.LocalizeString("Rhino UserData", 3837);
      }

      if (string.IsNullOrEmpty(className))
        return pluginId.ToString();

      return className;
    }

    private void AddUserDataChildren(AuditEntry parentEntry, string[] lines)
    {
      if (parentEntry == null || lines == null)
        return;

      var userDataInfos = ParseObjectUserData(lines);
      if (userDataInfos.Count == 0)
        return;

      if (parentEntry.Children == null)
        parentEntry.Children = new List<AuditEntry>();

      foreach (var userData in userDataInfos)
      {
        var child = AuditEntry.Create(0, File3dmTypeCodes.TCODE_OPENNURBS_CLASS_USERDATA);
        child.SizeInBytes = userData.SizeInBytes;
        child.PluginId = userData.PluginId;
        child.PluginName = ResolveUserDataPluginName(userData.PluginId, userData.ClassName);
        child.Name = child.PluginName;
        child.UserDataClassName = userData.ClassName;
        child.IsUserData = true;
        child.HasDetailedData = true;
        parentEntry.Children.Add(child);
      }
    }

    public System.Collections.Generic.List<AuditEntry> GetObjectTableOrganizedByLayer()
    {
      // The cache is cleared by Reset, Audit3dmFile, the option setter and
      // InvalidateLayerOrganizationCache. Callers must clear it once LayerOrganizationChanged is
      // set.
      if (m_layerOrganizedCache != null) return m_layerOrganizedCache;

      var objectTable = AuditEntries?.FirstOrDefault(e => e.TCODE == File3dmTypeCodes.TCODE_OBJECT_TABLE);

      AuditEntry NewLayerNode(LayerLite info, string name, int layerIndex) => new AuditEntry
      {
        Id = CreateSyntheticLayerGuid(info?.Id ?? Guid.Empty, info?.Index ?? layerIndex),
        Name = name,
        TCODE = File3dmTypeCodes.TCODE_LAYER_TABLE,
        ModelComponentType = ModelComponentType.Layer,
        LayerIndex = info?.Index ?? layerIndex,
        IsTable = false,
        IsValid = true,
        IsHidden = info?.Hidden ?? false,
        IsLocked = info?.Locked ?? false,
        Children = new List<AuditEntry>(),
        HasRhinoId = info != null,
        HasDetailedData = true,
        FileOffset = 0,
      };

      // Post-order: sum descendant sizes, sort children desc by size in a single tree walk.
      long FinalizeNode(AuditEntry node)
      {
        long total = 0;
        foreach (var c in node.Children)
          total += (c.ModelComponentType == ModelComponentType.Layer) ? FinalizeNode(c) : c.SizeInBytes;
        node.SizeInBytes = total;
        // Children are sorted by size, largest first, for the size map.
        node.Children = node.Children.OrderByDescending(t => t.SizeInBytes).ToList();
        return total;
      }

      if (objectTable == null || objectTable.Children == null || objectTable.Children.Count == 0)
      {
        m_layerOrganizedCache = new System.Collections.Generic.List<AuditEntry>();
        return m_layerOrganizedCache;
      }

      // Index Layers by full path.
      var layersByFullPath = new Dictionary<string, LayerLite>(StringComparer.Ordinal);
      var layerByIndex = new Dictionary<int, LayerLite>();
      foreach (var info in Layers)
      {
        if (info == null) continue;
        if (!string.IsNullOrEmpty(info.FullPath)) layersByFullPath[info.FullPath] = info;
        layerByIndex[info.Index] = info;
      }

      var nodesByPath = new Dictionary<string, AuditEntry>(StringComparer.Ordinal);
      var roots = new List<AuditEntry>();

      // Get or materialize the synthetic node for fullPath, auto-creating ancestors and
      // hooking into the tree. Idempotent - repeat calls return the existing node.
      AuditEntry EnsureLayerNode(string fullPath)
      {
        if (nodesByPath.TryGetValue(fullPath, out var existing)) return existing;

        layersByFullPath.TryGetValue(fullPath, out var info);
        var node = NewLayerNode(info, /*name=*/ fullPath, info?.Index ?? -1);
        nodesByPath[fullPath] = node;

        // "A::B::C" gets the parent "A::B". A separator at index 0 makes the node a root instead
        // of cutting off an empty parent name.
        int lastSep = fullPath.LastIndexOf(LayerPathSeparator, StringComparison.Ordinal);
        if (lastSep > 0)
          EnsureLayerNode(fullPath.Substring(0, lastSep)).Children.Add(node);
        else
          roots.Add(node);

        return node;
      }

      // Rows are grouped by LayerIndex, and each group appends its own rows. One layer node can
      // also be a parent reached through a path.
      foreach (var rowGroup in objectTable.Children.GroupBy(obj => obj.LayerIndex))
      {
        int layerIndex = rowGroup.Key;
        layerByIndex.TryGetValue(layerIndex, out var info);

        AuditEntry group;
        // An index with no known full path gets a flat root node named by its number.
        if (!string.IsNullOrEmpty(info?.FullPath))
        {
          group = EnsureLayerNode(info.FullPath);
        }
        else
        {
          group = NewLayerNode(null, $"Layer {layerIndex}", layerIndex);
          roots.Add(group);
        }
        group.Children.AddRange(rowGroup);
      }

      foreach (var r in roots)
        FinalizeNode(r);
      m_layerOrganizedCache = roots.OrderByDescending(r => r.SizeInBytes).ToList();

      return m_layerOrganizedCache;
    }

    public void InvalidateLayerOrganizationCache()
    {
      m_layerOrganizedCache = null;
    }

    /// <summary>
    /// Deterministic synthetic Guid for a layer aggregation node. Derived from
    /// the real Layer Guid (when one was resolved) plus the layer index slot
    /// found in the Object Table.
    /// </summary>
    private static Guid CreateSyntheticLayerGuid(Guid realLayerGuid, int layerIndexInObjectTable)
    {
      byte[] guidBytes = realLayerGuid.ToByteArray();
      // Shifting to base 1 means index -1 gives slot 0 and leaves the layer Guid unchanged. Index
      // 0 flips the lowest bit of the first byte, so the id differs from the real layer's.
      int slot = layerIndexInObjectTable + 1;                  // 1-based so synthetic ≠ Guid.Empty
      for (int i = 0; i < 4 && i < guidBytes.Length; i++)
      {
        guidBytes[i] ^= (byte)((slot >> (i * 8)) & 0xFF);
      }
      return new Guid(guidBytes);
    }

    /// <summary>
    /// Derives the synthetic Smaller Items bucket id of a parent by XOR-ing every byte of the parent id.
    /// </summary>
    public static Guid GenerateSmallerItemsId(Guid parentId)
    {
      // XOR every byte with 0xAA
      byte[] bytes = parentId.ToByteArray();
      for (int i = 0; i < bytes.Length; i++)
      {
        // XOR with 0xAA undoes itself, so applying it twice gives back the parent id. It also
        // never yields the parent id itself.
        bytes[i] ^= 0xAA;
      }
      return new Guid(bytes);
    }

    /// <summary>
    /// Returns the byte size below which an item in a container of
    /// <paramref name="containerSizeInBytes"/> counts as too small to click:
    /// <c>containerSizeInBytes × minClickableSize² / minDrawableArea</c>, rounded up.
    /// Returns 0 for an empty container.
    /// </summary>
    public static long CalculateSmallerItemsThreshold(
        long containerSizeInBytes,
        int minClickableSize,
        double minDrawableArea)
    {
      if (containerSizeInBytes <= 0) return 0L;
      double minClickableSizeD = (double)minClickableSize;
      // For example, a 20-pixel clickable size over a 400000 area gives 400/400000 = 0.001, so a
      // 5000000-byte total makes a threshold of 5000 bytes.
      double minClickableAreaD = minClickableSizeD * minClickableSizeD / minDrawableArea;
      return (long)Math.Ceiling((double)containerSizeInBytes * minClickableAreaD);
    }

    /// <summary>
    /// Computes the Smaller Items assignments for the current set of audit
    /// entries: top-level smaller items get rolled into the root bucket,
    /// and at every nested container the smaller items move into that container's
    /// own bucket. Idempotent - the dictionaries are cleared and rebuilt on each call.
    /// Populates <see cref="SmallerItemsIds"/>, <see cref="SmallerItemsChildIds"/>, and
    /// <see cref="ParentToSmallerItemsId"/>.
    /// </summary>
    public void ComputeSmallerItems(int minClickableSize, double minDrawableArea)
    {
      SmallerItemsIds.Clear();
      SmallerItemsChildIds.Clear();
      ParentToSmallerItemsId.Clear();

      if (AuditEntries == null) return;

      // Swap the Object Table's direct children for the synthetic-layer organised
      // children when organising by layer.
      var augmentedAuditEntries = new List<AuditEntry>();
      foreach (var entry in AuditEntries)
      {
        if (entry.TCODE == File3dmTypeCodes.TCODE_OBJECT_TABLE && OrganizeObjectTableByLayer)
        {
          var organised = GetObjectTableOrganizedByLayer();
          if (organised.Count > 0)
          {
            // A clone is used so the real object table keeps its flat children, while the size map
            // sees the layer tree.
            var clone = new AuditEntry
            {
              Id = entry.Id,
              TCODE = entry.TCODE,
              Name = entry.Name,
              IsTable = entry.IsTable,
              IsValid = entry.IsValid,
              SizeInBytes = organised.Sum(e => e.SizeInBytes),
              Children = organised,
              HasDetailedData = true,
            };
            augmentedAuditEntries.Add(clone);
            continue;
          }
        }
        augmentedAuditEntries.Add(entry);
      }

      // The threshold always comes from this grand total, so a small item is judged against the
      // whole file and not its parent.
      long totalSizeInBytes = augmentedAuditEntries.Sum(e => e.SizeInBytes);
      ClassifySmallerItems(augmentedAuditEntries, totalSizeInBytes, null, minClickableSize, minDrawableArea);
    }

    private void ClassifySmallerItems(
        List<AuditEntry> siblings,
        long totalSizeInBytes,
        Guid? parentId,
        int minClickableSize,
        double minDrawableArea)
    {
      // A single child is never bucketed, since that would hide its only sibling behind a bucket.
      if (siblings == null || siblings.Count <= 1) return;

      // One threshold derived from the total size, applied uniformly at every level.
      long threshold = CalculateSmallerItemsThreshold(
          totalSizeInBytes, minClickableSize, minDrawableArea);
      // A zero threshold means an empty total. Nothing can be smaller, so no bucket is made.
      if (threshold <= 0) return;

      var smallIds = new List<Guid>();
      foreach (var entry in siblings)
      {
        if (entry.SizeInBytes < threshold)
        {
          smallIds.Add(entry.Id);
          continue;
        }

        // Small items are bucketed whole and never recursed into. Only large items with two or
        // more children are checked below.
        if (entry.Children != null && entry.Children.Count > 1)
        {
          ClassifySmallerItems(
              entry.Children,
              totalSizeInBytes,
              entry.Id,
              minClickableSize,
              minDrawableArea);
        }
      }

      if (smallIds.Count > 0)
      {
        // Top-level smaller items all share one bucket under the synthetic
        // RootSmallerItemsId; nested smaller items each get their own bucket
        // tied to their parent.
        Guid syntheticId = parentId.HasValue
            ? GenerateSmallerItemsId(parentId.Value)
            : RootSmallerItemsId;

        SmallerItemsIds.Add(syntheticId);
        SmallerItemsChildIds[syntheticId] = smallIds;
        if (parentId.HasValue)
          ParentToSmallerItemsId[parentId.Value] = syntheticId;
      }
    }

    #endregion

    #region Layer helpers

    /// <summary>
    /// Plain DTO carrying Layer data the audit needs after File3dm is disposed.
    /// Replaces Rhino.DocObjects.Layer references that would otherwise survive past the
    /// using-block in ReadArchiveInfo.
    /// </summary>
    public class LayerLite
    {
      public int Index { get; set; }
      public string FullPath { get; set; }
      public Guid Id { get; set; }
      public string Name { get; set; }
      public bool Hidden { get; set; }
      public bool Locked { get; set; }
    }

    /// <summary>One user data block found in a record's text dump.</summary>
    private sealed class ObjectUserDataInfo
    {
      public long SizeInBytes;
      public Guid ClassId;
      public string ClassName;
      public Guid ItemId;
      public Guid PluginId;
    }

    #endregion

    #region Synthetic-layer lookup

    /// <summary>
    /// Returns the synthetic layer-tree node whose Id matches <paramref name="id"/>, or null
    /// when organising by layer is off or no node matches.
    /// </summary>
    public AuditEntry FindSyntheticLayerEntry(Guid id)
    {
      if (id == Guid.Empty) return null;
      if (!OrganizeObjectTableByLayer) return null;
      return FindEntryInTree(GetObjectTableOrganizedByLayer(), id);
    }

    private static AuditEntry FindEntryInTree(List<AuditEntry> entries, Guid id)
    {
      if (entries == null) return null;
      foreach (var e in entries)
      {
        if (e.Id == id) return e;
        var found = FindEntryInTree(e.Children, id);
        if (found != null) return found;
      }
      return null;
    }
    #endregion

    #region AuditEntry lookup

    /// <summary>
    /// Hashtable for O(1) lookup of parsed entries by Id. Built lazily on first lookup,
    /// covering <see cref="AuditEntries"/> and their descendants.
    /// Cleared across <see cref="Reset"/>.
    /// </summary>
    private Dictionary<Guid, AuditEntry> m_entryById;

    /// <summary>
    /// Returns the first <see cref="AuditEntry"/> whose <see cref="AuditEntry.Id"/>
    /// matches <paramref name="id"/>, or null when nothing is found. Covers entries in
    /// <see cref="AuditEntries"/> and, when organising by layer, the synthetic-layer entries from
    /// <see cref="GetObjectTableOrganizedByLayer"/>.
    /// </summary>
    public AuditEntry FindAuditEntryById(Guid id)
    {
      void IndexEntry(AuditEntry entry)
      {
        if (entry == null) return;
        // The first entry found with a given id wins, so ids shared by duplicate rows resolve to
        // the one visited first.
        if (entry.Id != Guid.Empty && !m_entryById.ContainsKey(entry.Id))
          m_entryById[entry.Id] = entry;
        if (entry.Children != null)
          foreach (var child in entry.Children) IndexEntry(child);
      }

      if (id == Guid.Empty) return null;
      if (m_entryById == null)
      {
        m_entryById = new Dictionary<Guid, AuditEntry>();
        if (AuditEntries != null)
          foreach (var root in AuditEntries) IndexEntry(root);
      }
      if (m_entryById.TryGetValue(id, out var found)) return found;

      // Fallback: the synthetic layer groupings are not reachable from AuditEntries.Children,
      // so walk the synthetic forest when organising by layer.
      if (OrganizeObjectTableByLayer)
      {
        // Synthetic layer nodes are looked up on every call instead of indexed, so the index stays
        // valid when the layer cache is rebuilt.
        var synth = FindEntryInTree(GetObjectTableOrganizedByLayer(), id);
        if (synth != null) return synth;
      }
      return null;

    }
    #endregion

    #region Render-material index

    /// <summary>
    /// Maps each render-material Guid to the set of audited object Guids that reference it.
    /// Rebuilt when the Object Table is filled from the open document; cleared in <see cref="Reset"/>.
    /// </summary>
    private Dictionary<Guid, HashSet<Guid>> m_objectIdsByRenderMaterialId;

    /// <summary>
    /// Records the object under every render material it references.
    /// </summary>
    private void IndexObjectRenderMaterials(Rhino.DocObjects.RhinoObject obj)
    {
      if (m_objectIdsByRenderMaterialId == null || obj is null)
        return;

      foreach (var renderMaterialId in AuditEntryReveal.EnumerateObjectRenderMaterialIds(obj))
      {
        if (renderMaterialId == Guid.Empty)
          continue;

        if (!m_objectIdsByRenderMaterialId.TryGetValue(renderMaterialId, out var objectIds))
        {
          objectIds = new HashSet<Guid>();
          m_objectIdsByRenderMaterialId[renderMaterialId] = objectIds;
        }
        objectIds.Add(obj.Id);
      }
    }

    /// <summary>
    /// Resolves the set of object Ids that reference any of the supplied render-material Ids.
    /// Returns null when the index has not been built yet, and an empty set when no objects
    /// reference the supplied ids.
    /// </summary>
    public IReadOnlyCollection<Guid> GetObjectIdsUsingRenderMaterials(IEnumerable<Guid> renderMaterialInstanceIds)
    {
      // The index is only built by FillObjectTableFromDoc. Before that, null tells callers there
      // is no answer yet, not that no object uses the materials.
      if (m_objectIdsByRenderMaterialId == null || renderMaterialInstanceIds == null)
        return null;

      var result = new HashSet<Guid>();
      foreach (var rmInstanceId in renderMaterialInstanceIds)
      {
        if (m_objectIdsByRenderMaterialId.TryGetValue(rmInstanceId, out var objectIds))
          result.UnionWith(objectIds);
      }
      return result;
    }
    #endregion
  }
}
