Namespace Grasshopper.EtoResources
Friend Class Res_FileIcons

#Region "private"
  Private Shared Function ResourceBitmap(name As String) As Eto.Drawing.Bitmap
    name = String.Format("Grasshopper.{0}", name)
    Dim stream As System.IO.Stream = GetType(Res_FileIcons).Assembly.GetManifestResourceStream(name)
    Return New Eto.Drawing.Bitmap(stream)
  End Function
  Private Shared Function ResourceIcon(name As String) As Eto.Drawing.Icon
    name = String.Format("Grasshopper.{0}", name)
    Dim stream As System.IO.Stream = GetType(Res_FileIcons).Assembly.GetManifestResourceStream(name)
    Return New Eto.Drawing.Icon(stream)
  End Function
  Private Shared Function ResourceString(name As String) As String
    name = String.Format("Grasshopper.{0}", name)
    Dim str As String
    Dim stream As System.IO.Stream = GetType(Res_FileIcons).Assembly.GetManifestResourceStream(name)
    Using reader As New System.IO.StreamReader(stream, System.Text.Encoding.UTF8)
      str = reader.ReadToEnd
    End Using
    Return str
  End Function
#End Region

  Friend Shared ReadOnly Property AssemblyDll_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("AssemblyDll_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property AssemblyExe_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("AssemblyExe_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property AssemblyGha_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("AssemblyGha_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property AssemblyRhp_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("AssemblyRhp_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property AssemblyUnk_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("AssemblyUnk_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property FileCSharp_24x24 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("FileCSharp_24x24.png")
    End Get
  End Property
  Friend Shared ReadOnly Property FileVisualBasic_24x24 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("FileVisualBasic_24x24.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Assembly_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Assembly_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Assembly_24 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Assembly_24.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Assembly_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Assembly_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Assembly_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Assembly_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Assembly_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Assembly_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Assembly_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Assembly_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Binary_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Binary_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Binary_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Binary_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Binary_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Binary_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Binary_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Binary_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Binary_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Binary_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Cluster_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Cluster_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Cluster_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Cluster_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Cluster_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Cluster_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Cluster_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Cluster_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Cluster_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Cluster_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Glossary_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Glossary_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Glossary_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Glossary_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Glossary_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Glossary_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Glossary_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Glossary_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Glossary_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Glossary_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Layout_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Layout_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Layout_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Layout_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Layout_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Layout_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Layout_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Layout_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Layout_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Layout_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Link_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Link_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Link_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Link_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Link_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Link_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Link_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Link_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Link_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Link_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Plugin As Eto.Drawing.Icon
    Get
      Return ResourceIcon("GH_Plugin.ico")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Plugin_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Plugin_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Plugin_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Plugin_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_User_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_User_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_User_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_User_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_User_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_User_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_User_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_User_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_User_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_User_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Xml_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Xml_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Xml_256 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Xml_256.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Xml_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Xml_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Xml_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Xml_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GH_Xml_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GH_Xml_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GenericConsoleApplication_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GenericConsoleApplication_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GenericConsoleApplication_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GenericConsoleApplication_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GenericConsoleApplication_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GenericConsoleApplication_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GenericConsoleApplication_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GenericConsoleApplication_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GenericDynamicLibrary_16 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GenericDynamicLibrary_16.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GenericDynamicLibrary_32 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GenericDynamicLibrary_32.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GenericDynamicLibrary_48 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GenericDynamicLibrary_48.png")
    End Get
  End Property
  Friend Shared ReadOnly Property GenericDynamicLibrary_96 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("GenericDynamicLibrary_96.png")
    End Get
  End Property
  Friend Shared ReadOnly Property MRU_GHX_32x36 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("MRU_GHX_32x36.png")
    End Get
  End Property
  Friend Shared ReadOnly Property MRU_GHX_Missing_32x36 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("MRU_GHX_Missing_32x36.png")
    End Get
  End Property
  Friend Shared ReadOnly Property MRU_GH_32x36 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("MRU_GH_32x36.png")
    End Get
  End Property
  Friend Shared ReadOnly Property MRU_GH_Missing_32x36 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("MRU_GH_Missing_32x36.png")
    End Get
  End Property
  Friend Shared ReadOnly Property MRU_ScriptCache_32x36 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("MRU_ScriptCache_32x36.png")
    End Get
  End Property
  Friend Shared ReadOnly Property MRU_Unknown_32x36 As Eto.Drawing.Bitmap
    Get
      Return ResourceBitmap("MRU_Unknown_32x36.png")
    End Get
  End Property

End Class
End Namespace
