' Defines the Colour parameter, which holds GH_Colour values. It has no viewport prompting: both
' prompt functions always return cancel, and the prompt setup and recovery hooks are empty. Values
' are entered instead through a colour picker embedded in the parameter menu. The picker's
' ColourChanged handler replaces all persistent data with the picked colour. On the final change
' of an edit, that handler also records undo and expires the solution. The help text is in
' Chinese.
Imports System
Imports System.ComponentModel

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Colour
    Inherits GH_PersistentParam(Of GH_Colour)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("颜色", "Col", "包含一组 RGB 颜色", "参数", "初始"))
    End Sub
    Protected Overrides Function InstantiateT() As GH_Colour
      Return New GH_Colour
    End Function
    ''' <summary>
    ''' Only a System.Drawing.Color is wrapped here; anything else gets Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Colour
      If TypeOf (data) Is Color Then Return New GH_Colour(CType(data, Color))

      Return Nothing
    End Function
    ''' <summary>
    ''' Always cancel, because colours cannot be picked from the viewport.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Colour) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Colour)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Combines the secondary group flag with the dropdown flag.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Colour_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Colour"
      End Get
    End Property

    ''' <summary>
    ''' The picker starts on the first persistent colour. If that item is Nothing it starts on
    ''' Transparent, and if there is no persistent data it starts on White.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem("设置一个 Colour")

      Dim picker As New GH_ColourPicker
      picker.AllowNumericInput = False

      If (Me.PersistentDataCount > 0) Then
        Dim col As GH_Colour = PersistentData.FirstItem(True)
        If (col Is Nothing) Then
          picker.Colour = Color.Transparent
        Else
          picker.Colour = col.Value
        End If
      Else
        picker.Colour = Color.White
      End If
      picker.BackColor = SystemColors.Window

      ' Width and menu size go through UiAdjust, so they scale with the UI setting.
      picker.Width = Global_Proc.UiAdjust(200)
      picker.Height = picker.DesiredHeight
      AddHandler picker.ColourChanged, AddressOf ColourPicker_ColourChanged
      GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, picker, Nothing, True, Global_Proc.UiAdjust(300), True)

      Return item
    End Function

    ''' <summary>
    ''' Intermediate events, such as those during a drag, still replace the data and raise the
    ''' change event, but they skip the undo record and the recompute. Only the final event records
    ''' undo, before the data is cleared, and then expires the solution.
    ''' </summary>
    Private Sub ColourPicker_ColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
      If (Not e.Intermediate) Then RecordPersistentDataEvent("Set Colour")
      PersistentData.Clear()

      PersistentData.Append(New GH_Colour(e.Colour))
      Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
      If (Not e.Intermediate) Then Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Empty, because prompting always cancels and there is no viewport state to prepare or
    ''' restore.
    ''' </summary>
    Protected Overrides Sub PrepareForPrompt()
    End Sub
    Protected Overrides Sub RecoverFromPrompt()
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
         .Title = "颜色 参数",
         .Description = "表示颜色值的集合。 " & vbLf & "颜色组件能够存储持久数据。您可以通过参数右键菜单设置持久记录（内化数据）。",
         .ContactURI = "https://forum.example/"
       }
      html.AddRemark("颜色参数支持多种数据格式：字符串、点和向量均有可能被转换为颜色。",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function

    ''' <summary>
    ''' The type identifier is a fixed literal and must stay constant.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
      End Get
    End Property
  End Class
End Namespace
