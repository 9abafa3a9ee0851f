Namespace Grasshopper.GUI
  ''' <summary>
  ''' Base class for settings categories with a fixed name and icon.
  ''' </summary>
  Public MustInherit Class GH_SettingsCategory
    Implements IGH_SettingCategory

    ''' <summary>
    ''' Name and icon are set once in the constructor and never change afterwards. Description is
    ''' the one member each derived category must supply.
    ''' </summary>
    Private ReadOnly m_name As String
    Private ReadOnly m_icon As Drawing.Bitmap

    ''' <summary>
    ''' The constructor is protected, so categories are only made through derived classes. The name
    ''' and icon are stored exactly as passed.
    ''' </summary>
    Protected Sub New(ByVal name As String, ByVal icon As Drawing.Bitmap)
      m_name = name
      m_icon = icon
    End Sub

    Public ReadOnly Property Name As String Implements IGH_SettingCategory.Name
      Get
        Return m_name
      End Get
    End Property
    Public MustOverride ReadOnly Property Description As String Implements IGH_SettingCategory.Description
    Public ReadOnly Property Icon As Drawing.Bitmap Implements IGH_SettingCategory.Icon
      Get
        Return m_icon
      End Get
    End Property
  End Class
End Namespace
