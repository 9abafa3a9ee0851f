using System.Runtime.InteropServices;

// The plug-in's id: the host tells its plug-ins apart by it (the export plug-ins it lists by their file types).
[assembly: Guid("069B4BFF-EB45-4ECA-8E0D-D1DAC2F57B05")]
