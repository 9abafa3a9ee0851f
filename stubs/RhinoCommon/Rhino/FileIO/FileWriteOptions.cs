// Stand-in for the CAD host's options for writing a file.
namespace Rhino.FileIO
{
  public class FileWriteOptions : System.IDisposable
  {
    /// <summary>The options release the handle the host's file functions take them by.</summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
    System.Runtime.InteropServices.GCHandle m_handle;
    /// <summary>The options as the host's file functions take them.</summary>
    public System.IntPtr ConstPointer(bool allocateIfNull)
    {
      if (!m_handle.IsAllocated) m_handle = System.Runtime.InteropServices.GCHandle.Alloc(this);
      return System.Runtime.InteropServices.GCHandle.ToIntPtr(m_handle);
    }
    internal static FileWriteOptions FromPointer(System.IntPtr pointer) { return pointer == System.IntPtr.Zero ? null : System.Runtime.InteropServices.GCHandle.FromIntPtr(pointer).Target as FileWriteOptions; }
    public bool CreateBackupFiles { get; set; }
    public bool CreateOtherBackupFiles { get; set; }
    public string BackupFileFolder { get; set; }
    /// <summary>Whether the file dialogs may show for a document that has no window.</summary>
    public bool AllowUserInterfaceWithHeadlessDocument { get; set; }
    string m_file_name;
    /// <summary>The file the options were used to write (set by the host's save functions).</summary>
    public string GetFileName() { return m_file_name; }
    internal void SetFileName(string fileName) { m_file_name = fileName; }
    public bool FileTypeIs3dm => string.Equals(System.IO.Path.GetExtension(m_file_name ?? string.Empty), ".3dm", System.StringComparison.OrdinalIgnoreCase);
    /// <summary>The model-file version written.</summary>
    public int Rhino3dmVersion => FileVersion;
    public bool SuppressAllInput { get; set; }
    public bool UpdateDocumentPath { get; set; } = true;
    public bool WriteSelectedObjectsOnly { get; set; }
    public bool WriteGeometryOnly { get; set; }
    public RhinoDoc RhinoDoc { get; set; }
    public bool SuppressDialogBoxes { get; set; }
    public bool IncludeRenderMeshes { get; set; } = true;
    public bool WriteUserData { get; set; } = true;
    public bool IncludeHistory { get; set; } = true;
    public bool IncludePreviewImage { get; set; } = true;
    public int FileVersion { get; set; } = 8;
  }
}
