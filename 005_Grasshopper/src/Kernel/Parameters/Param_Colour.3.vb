' Defines the colour parameter, which stores RGB colours as persistent data and edits them through
' a colour picker in its context menu rather than through command-line prompts. Both prompt
' methods cancel at once, and the prompt preparation and recovery hooks are empty to match. The
' menu builder seeds the picker from the first persistent colour and subscribes
' ColourPicker_ColourChanged. That handler replaces the persistent data with the chosen colour and
' uses the event's Intermediate flag to decide whether to record undo and recompute.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a <see cref="GH_Colour"/> parameter.
  ''' </summary>
  Public Class Param_Colour
    Inherits GH_PersistentParam(Of GH_Colour)
#Region " Constructors "

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("色彩", "Col", "包含一组RGB色彩", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Colour
      Return New GH_Colour
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Colour
      ' Only a System.Drawing.Color is wrapped directly here; other inputs return Nothing from
      ' this method.
      If TypeOf data Is Drawing.Color Then Return New GH_Colour(DirectCast(data, Color))
      Return Nothing
    End Function

#End Region

#Region " Value Boundary Display "

    ''' <summary>
    ''' Colour parameters can have independent values, but have no manipulation gumballs.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Colour) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Colour parameters can have independent values, but have no manipulation gumballs.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Colour)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region " Exposure "

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

#End Region

#Region " UI Methods "

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Colour_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Colour"
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim menu_setColour As New ToolStripMenuItem("色彩(&C)")

      ' Create colour picker
      Dim picker = New GH_ColourPicker With
        {
          .AllowNumericInput = False
      }
      ' Sets the picker's starting colour. It uses the first persistent item when data exists,
      ' Transparent if that item is Nothing, and White when no persistent data is stored.
      If (Me.PersistentDataCount > 0) Then
        Dim firstColour As GH_Colour = Me.PersistentData.FirstItem(True)
        If (firstColour Is Nothing) Then
          picker.Colour = Color.Transparent
        Else
          picker.Colour = firstColour.Value
        End If
      Else
        picker.Colour = Color.White
      End If
      picker.BackColor = SystemColors.Window
      ' Sizes go through UiAdjust, and the height follows the picker's own DesiredHeight.
      picker.Width = Global_Proc.UiAdjust(200)
      picker.Height = picker.DesiredHeight

      AddHandler picker.ColourChanged, AddressOf ColourPicker_ColourChanged
      Menu_AppendCustomItem(menu_setColour.DropDown, picker, Nothing, True, Global_Proc.UiAdjust(300), True)

      Return menu_setColour
    End Function
    Private Sub ColourPicker_ColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
      ' Undo is recorded only for non-intermediate changes.
      If Not e.Intermediate Then
        RecordPersistentDataEvent("设置色彩")
      End If
      ' Every change, intermediate or not, replaces all persistent data with the single picked
      ' colour and raises the change event.
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_Colour(e.Colour))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ' Only a non-intermediate change expires the solution, so intermediate updates trigger no
      ' recomputation.
      If Not e.Intermediate Then
        Me.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Left empty, since both prompt methods cancel without any interaction.
    ''' </summary>
    Protected Overrides Sub PrepareForPrompt()
      ' Do nothing
    End Sub
    Protected Overrides Sub RecoverFromPrompt()
      ' Do nothing
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim S As New HTML.GH_HtmlFormatter(Me) With {
          .Title = "色彩(Colour)参数",
          .Description = "表示一组色彩。色彩参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。",
          .ContactURI = "https://discourse.teltera.com/"
      }

      S.AddRemark("色彩参数接受多种格式的数据。字符串、点和向量有时可以转换为色彩。", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)

      Return S.HtmlFormat()
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
      End Get
    End Property
  End Class

End Namespace
