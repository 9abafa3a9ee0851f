// Stand-in for the host's file-name getter modes.
namespace Rhino.Input.Custom
{
  public enum GetFileNameMode
  {
    Open = 0, OpenForInsert = 1, OpenForImport = 2, OpenForReference = 3, OpenFileName = 4, OpenTemplate = 5, OpenImage = 6,
    OpenRhinoOnly = 7, OpenTextFile = 8, OpenWorksession = 9, Import = 10, Attach = 11, LoadPlugIn = 12,
    Save = 13, SaveSmall = 14, SaveTemplate = 15, SaveAs = 16, Export = 17, SaveFileName = 18, SaveTextFile = 19,
    SaveWorksession = 20, ScreenCapture = 21, ExportPrint = 22, MaciOSImport = 23
  }
}
