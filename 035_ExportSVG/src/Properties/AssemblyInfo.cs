using System.Runtime.InteropServices;

// The plug-in's id: the host tells its plug-ins apart by it (the export plug-ins it lists by their file types).
[assembly: Guid("07E09809-9BB2-43D9-9540-F2AA1B13A6B8")]
