' Exposes bitmaps embedded in the assembly's resources as shared read-only properties, so callers
' reach them through one class instead of the generated resource classes. The two plain icons come
' from the object-icon resource set, and the sixteen signal icons come from the signal-icon set.
' The private constructor keeps the class from ever being instantiated, so every member is reached
' through the type name.
Imports Microsoft.VisualBasic
Imports System.Drawing

Namespace Grasshopper.Plugin
''' <summary>
''' Provides complete access to all Grasshopper Resource Streams.
''' </summary>
Public NotInheritable Class GH_ResourceGate

#Region "Private Constructor"
  ' The following constructor makes sure that no instances are ever created.
  Private Sub New()

  End Sub
#End Region

  ''' <summary>
  ''' White and black variants exist only at 24x24 and come from the object-icon set, unlike the
  ''' signal icons below.
  ''' </summary>
  Public Shared ReadOnly Property WhiteIcon() As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Icon_White_24x24
    End Get
  End Property

  Public Shared ReadOnly Property BlackIcon() As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Icon_Black_24x24
    End Get
  End Property

  ''' <summary>
  ''' Each signal kind (OK, Warning, Error, Info) comes in 40, 24, 16 and 12 pixel sizes, and no
  ''' property scales an image, so callers choose the size by property name.
  ''' </summary>
  Public Shared ReadOnly Property OK_40x40() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.OK_40x40
    End Get
  End Property

  Public Shared ReadOnly Property OK_24x24() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.OK_24x24
    End Get
  End Property

  Public Shared ReadOnly Property OK_16x16() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.OK_16x16
    End Get
  End Property

  Public Shared ReadOnly Property OK_12x12() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.OK_12x12
    End Get
  End Property

  ''' <summary>
  ''' Warning icons repeat the same four-size pattern, all read from the signal-icon set.
  ''' </summary>
  Public Shared ReadOnly Property Warning_40x40() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Warning_40x40
    End Get
  End Property

  Public Shared ReadOnly Property Warning_24x24() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Warning_24x24
    End Get
  End Property

  Public Shared ReadOnly Property Warning_16x16() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Warning_16x16
    End Get
  End Property

  Public Shared ReadOnly Property Warning_12x12() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Warning_12x12
    End Get
  End Property

  ''' <summary>
  ''' Error icons follow the same four sizes.
  ''' </summary>
  Public Shared ReadOnly Property Error_40x40() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Error_40x40
    End Get
  End Property

  Public Shared ReadOnly Property Error_24x24() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Error_24x24
    End Get
  End Property

  Public Shared ReadOnly Property Error_16x16() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Error_16x16
    End Get
  End Property

  Public Shared ReadOnly Property Error_12x12() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Error_12x12
    End Get
  End Property

  ''' <summary>
  ''' Info icons complete the set, so adding a new size means adding one property for each of the
  ''' four kinds.
  ''' </summary>
  Public Shared ReadOnly Property Info_40x40() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Info_40x40
    End Get
  End Property

  Public Shared ReadOnly Property Info_24x24() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Info_24x24
    End Get
  End Property

  Public Shared ReadOnly Property Info_16x16() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Info_16x16
    End Get
  End Property

  Public Shared ReadOnly Property Info_12x12() As Bitmap
    Get
      Return My.Resources.Res_SignalIcons.Info_12x12
    End Get
  End Property

End Class
End Namespace
