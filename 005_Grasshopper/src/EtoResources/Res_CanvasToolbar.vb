' Loads images, icons and text that are embedded in this assembly as manifest resources, and
' exposes the canvas toolbar images as shared read-only properties. Every property getter passes a
' file name to ResourceBitmap. ResourceBitmap adds the root namespace prefix, opens the embedded
' stream and wraps it in a new Eto bitmap. Nothing is cached, so each property read opens the
' resource again and returns a separate Bitmap object. ResourceIcon and ResourceString build the
' full name the same way but produce an Eto icon or UTF-8 text instead.
Namespace Grasshopper.EtoResources

  ''' <summary>
  ''' All members are Shared and the class keeps no fields, so there is nothing to set up before
  ''' reading a property, and calls can come in any order.
  ''' </summary>
  Public Class Res_CanvasToolbar

    ''' <summary>
    ''' Turns a bare file name into a bitmap; every image accessor in this class routes through
    ''' here.
    ''' </summary>
    Private Shared Function ResourceBitmap(name As String) As Eto.Drawing.Bitmap
      ' The embedded name is the root namespace plus the file name, so "Target_24x24.png" becomes
      ' "Grasshopper.Target_24x24.png". Manifest lookups are case-sensitive, so an image renamed
      ' in the project must be renamed exactly here too.
      name = String.Format("Grasshopper.{0}", name)
      ' Searching the assembly that defines this class, rather than the calling one, keeps lookups
      ' correct when the Public properties are read from elsewhere. GetManifestResourceStream
      ' returns Nothing when no resource carries that exact name.
      Dim s As IO.Stream = GetType(Res_CanvasToolbar).Assembly.GetManifestResourceStream(name)
      ' A new bitmap is built on every call, so two reads of the same property give two distinct
      ' objects.
      Return New Eto.Drawing.Bitmap(s)
    End Function
    ''' <summary>
    ''' Uses the same name rule as ResourceBitmap, but the stream is read as an Eto icon rather than
    ''' a bitmap.
    ''' </summary>
    Private Shared Function ResourceIcon(name As String) As Eto.Drawing.Icon
      name = String.Format("Grasshopper.{0}", name)
      Dim s As IO.Stream = GetType(Res_CanvasToolbar).Assembly.GetManifestResourceStream(name)
      Return New Eto.Drawing.Icon(s)
    End Function
    ''' <summary>
    ''' Uses the same name rule as the other helpers, but returns the resource's contents as text.
    ''' </summary>
    Private Shared Function ResourceString(name As String) As String
      name = String.Format("Grasshopper.{0}", name)
      Dim s As IO.Stream = GetType(Res_CanvasToolbar).Assembly.GetManifestResourceStream(name)
      ' The bytes are decoded as UTF-8, so a resource saved in another encoding would come back
      ' with altered characters. Disposing the reader also closes the resource stream.
      Using r As New IO.StreamReader(s, System.Text.Encoding.UTF8)
        ' ReadToEnd returns the whole resource as one string. Returning from inside the Using
        ' block still disposes the reader first.
        Return r.ReadToEnd
      End Using
    End Function

    '==========================================
    ' Accessors for the icons.
    '==========================================
    Friend Shared ReadOnly Property AddDataItem_24x24() As Eto.Drawing.Bitmap
      Get
        ' Each accessor passes the file name with its extension. The full resource name is formed
        ' by the rule in ResourceBitmap, so the string here must match the embedded file exactly.
        Return ResourceBitmap("AddDataItem_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property AddPathItem_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("AddPathItem_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Add_Group_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Add_Group_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Add_Label_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Add_Label_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Add_Separator_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Add_Separator_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property AutoUpdate_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("AutoUpdate_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property BeforeAfterSolveInstance_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("BeforeAfterSolveInstance_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property BlackYellowBands_16x16() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("BlackYellowBands_16x16.png")
      End Get
    End Property
    ''' <summary>
    ''' The 24x10 suffix is only part of the resource name; the code never checks an image's
    ''' dimensions.
    ''' </summary>
    Friend Shared ReadOnly Property BracketClose_24x10() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("BracketClose_24x10.png")
      End Get
    End Property
    Friend Shared ReadOnly Property BracketOpen_24x10() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("BracketOpen_24x10.png")
      End Get
    End Property
    Friend Shared ReadOnly Property DeleteDataItem_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("DeleteDataItem_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property EditDataAsText_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("EditDataAsText_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Edit_Mode_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Edit_Mode_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' The four Focus corner images share one naming pattern and differ only by corner word.
    ''' </summary>
    Friend Shared ReadOnly Property Focus_LowerLeft_20x20() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Focus_LowerLeft_20x20.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Focus_LowerRight_20x20() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Focus_LowerRight_20x20.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Focus_UpperLeft_20x20() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Focus_UpperLeft_20x20.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Focus_UpperRight_20x20() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Focus_UpperRight_20x20.png")
      End Get
    End Property
    Friend Shared ReadOnly Property NamedViewClosed_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("NamedViewClosed_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Declared Public, unlike the Friend accessors around it, so code outside this assembly can
    ''' also read it.
    ''' </summary>
    Public Shared ReadOnly Property NamedView_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("NamedView_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property OpenFile_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("OpenFile_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' The Preview_ accessors are ordinary lookups; nothing here ties an image to the preview
    ''' setting it is named after.
    ''' </summary>
    Friend Shared ReadOnly Property Preview_BumpZBuffer_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_BumpZBuffer_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_Gumballs_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_Gumballs_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_MeshEdges_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_MeshEdges_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_Off_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_Off_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_PreviewMeshCoarse_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_PreviewMeshCoarse_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_PreviewMeshCustom_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_PreviewMeshCustom_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_PreviewMeshDocument_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_PreviewMeshDocument_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_PreviewMeshNone_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_PreviewMeshNone_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_PreviewMeshSmooth_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_PreviewMeshSmooth_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_Selected_Filter_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_Selected_Filter_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_Settings_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_Settings_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_Shaded_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_Shaded_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Preview_Wireframe_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Preview_Wireframe_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property SaveFile_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("SaveFile_24x24.png")
      End Get
    End Property
    ''' <summary>
    ''' Also Public, so changing its name or return type affects callers outside this assembly.
    ''' </summary>
    Public Shared ReadOnly Property ShrinkWindow_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("ShrinkWindow_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Sketch_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Sketch_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property TargetInactive_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("TargetInactive_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property Target_24x24() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("Target_24x24.png")
      End Get
    End Property
    Friend Shared ReadOnly Property ZoomAllObjects_20x20() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("ZoomAllObjects_20x20.png")
      End Get
    End Property
    ''' <summary>
    ''' Like every accessor above, this hands back a new bitmap on each read.
    ''' </summary>
    Friend Shared ReadOnly Property ZoomSelectedObjects_20x20() As Eto.Drawing.Bitmap
      Get
        Return ResourceBitmap("ZoomSelectedObjects_20x20.png")
      End Get
    End Property

  End Class

End Namespace
