' Exposes a fixed set of stock bitmaps as shared read-only properties, so callers fetch icons by
' role instead of naming resource entries themselves. Each getter only returns one entry from the
' generated My.Resources classes: object icons come from Res_ObjectIcons and file icons from
' Res_FileIcons. No state is kept and no call order applies.
Namespace Grasshopper.GUI
  ''' <summary>
  ''' The class is sealed and is never instantiated, because the constructor below is private; every
  ''' property is Shared.
  ''' </summary>
  Public NotInheritable Class GH_StandardIcons

#Region " Object Icons "

    Private Sub New()

    End Sub

    ''' <summary>
    ''' The size suffix in each property name repeats the suffix of the resource it returns, so
    ''' renaming a resource in the project means changing the matching getter here.
    ''' </summary>
    Public Shared ReadOnly Property UnknownObjectIcon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Unknown_24x24
      End Get
    End Property

    Public Shared ReadOnly Property BlankParameterIcon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Icon_Black_24x24
      End Get
    End Property

    Public Shared ReadOnly Property BlankObjectIcon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Icon_White_24x24
      End Get
    End Property

    Public Shared ReadOnly Property UserObjectIcon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_UserObject_24x24
      End Get
    End Property

    Public Shared ReadOnly Property ClusterIcon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Cluster_24x24
      End Get
    End Property

    Public Shared ReadOnly Property GroupIcon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Group_24x24
      End Get
    End Property

    Public Shared ReadOnly Property FlattenIcon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_FlattenStructure_24x24
      End Get
    End Property

    Public Shared ReadOnly Property GraftIcon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Graft_24x24
      End Get
    End Property

#End Region

#Region " File Icons "
    ''' <summary>
    ''' File icons form a separate group. The GH and GHX entries each have a paired Missing entry,
    ''' and the assembly entries carry a 32x32 suffix instead of 32x36.
    ''' </summary>
    Public Shared ReadOnly Property FileIconGH_32x36() As Drawing.Bitmap
      Get
        Return My.Resources.Res_FileIcons.MRU_GH_32x36
      End Get
    End Property
    Public Shared ReadOnly Property FileIconGHMissing_32x36() As Drawing.Bitmap
      Get
        Return My.Resources.Res_FileIcons.MRU_GH_Missing_32x36
      End Get
    End Property
    Public Shared ReadOnly Property FileIconGHX_32x36() As Drawing.Bitmap
      Get
        Return My.Resources.Res_FileIcons.MRU_GHX_32x36
      End Get
    End Property
    Public Shared ReadOnly Property FileIconGHXMissing_32x36() As Drawing.Bitmap
      Get
        Return My.Resources.Res_FileIcons.MRU_GHX_Missing_32x36
      End Get
    End Property
    ''' <summary>
    ''' The four assembly icons (Dll, Exe, Gha, Rhp) read from the same Res_FileIcons class as the
    ''' MRU icons above.
    ''' </summary>
    Public Shared ReadOnly Property FileIconDll_32x32() As Drawing.Bitmap
      Get
        Return My.Resources.Res_FileIcons.AssemblyDll_32
      End Get
    End Property
    Public Shared ReadOnly Property FileIconExe_32x32() As Drawing.Bitmap
      Get
        Return My.Resources.Res_FileIcons.AssemblyExe_32
      End Get
    End Property
    Public Shared ReadOnly Property FileIconGha_32x32() As Drawing.Bitmap
      Get
        Return My.Resources.Res_FileIcons.AssemblyGha_32
      End Get
    End Property
    Public Shared ReadOnly Property FileIconRhp_32x32() As Drawing.Bitmap
      Get
        Return My.Resources.Res_FileIcons.AssemblyRhp_32
      End Get
    End Property
#End Region

  End Class
End Namespace
