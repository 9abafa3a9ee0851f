' Defines the parameter that holds colours. Drawing.Color values are wrapped as GH_Colour.
' Viewport prompting is switched off, so values are set through a colour picker embedded in the
' context menu. Each picker change replaces the persistent data with that single colour and raises
' a change event. Only the final change of an edit records undo and recomputes the solution.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Colour
    Inherits GH_PersistentParam(Of GH_Colour)

#Region "Constructor"

    ''' <summary>
    ''' Create a new instance
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("色彩", "Col", "包含一组RGB色彩", "Params", "Primitive"))
    End Sub

#End Region

    Protected Overrides Function InstantiateT() As GH_Colour
      Return New GH_Colour()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_Colour
      ' Only a real Drawing.Color is wrapped directly. Other inputs return Nothing here.
      If (TypeOf (data) Is Drawing.Color) Then
        Return New GH_Colour(CType(data, Drawing.Color))
      End If

      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Colour) As GH_GetterResult
      ' Both prompts always cancel because colours are never picked in the Rhino viewport.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As System.Collections.Generic.List(Of Types.GH_Colour)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The flags combine, placing the parameter in the secondary group and in a dropdown.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Colour_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "色彩"
      End Get
    End Property
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim item As New System.Windows.Forms.ToolStripMenuItem("色彩(&C)")

      Dim picker As New GH_ColourPicker()
      picker.AllowNumericInput = False

      ' The picker starts at the first stored colour. It shows Transparent if that first item
      ' comes back as Nothing, and White when there is no persistent data at all.
      If (Me.PersistentDataCount > 0) Then
        Dim first As GH_Colour = Me.PersistentData.FirstItem(True)
        If (first Is Nothing) Then
          picker.Colour = Drawing.Color.Transparent
        Else
          picker.Colour = first.Value
        End If
      Else
        picker.Colour = Drawing.Color.White
      End If

      picker.BackColor = System.Drawing.SystemColors.Window
      picker.Width = 200
      picker.Height = picker.DesiredHeight
      ' Every change in the picker is routed to ColourPicker_ColourChanged.
      AddHandler picker.ColourChanged, AddressOf ColourPicker_ColourChanged

      GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, picker, Nothing, True, 300, True)

      Return item
    End Function

    Private Sub ColourPicker_ColourChanged(ByVal sender As Object, ByVal e As Base.GH_ColourPickerEventArgs)
      ' Intermediate changes, such as those made while dragging, skip the undo record, so one edit
      ' leaves a single undo step.
      If Not e.Intermediate Then RecordPersistentDataEvent("设置色彩")

      ' Every change, intermediate or final, replaces all persistent data with exactly one colour
      ' and notifies listeners.
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_Colour(e.Colour))
      OnObjectChanged(GH_ObjectEventType.PersistentData)

      ' The solution is recomputed only when the change is final, not on each intermediate step.
      If Not e.Intermediate Then ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Both are empty because neither prompt ever runs.
    ''' </summary>
    Protected Overrides Sub PrepareForPrompt()
    End Sub
    Protected Overrides Sub RecoverFromPrompt()
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New HTML.GH_HtmlFormatter(Me) With {.Title = "色彩（Colour）参数", .Description = "表示一组色彩。色彩参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。", .ContactURI = "help@params.example"}
      html.AddRemark("色彩参数接受多种格式的数据。字符串、点和向量有时可以转换为色彩。", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier of this parameter type. A different value would make this a different
        ' type.
        Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
      End Get
    End Property

  End Class
End Namespace
