Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Tag shown when a parameter simplifies the paths of its data.
  ''' </summary>
  Friend Class GH_StateTag_Simplify
    Inherits GH_StateTag

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "Simplify"
      End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
      Get
        Return "Data inside this parameter is simplified"
      End Get
    End Property

    Public Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ContextMenu.Modifier_Simplify_16x16
      End Get
    End Property
  End Class
End Namespace
