' Defines a data-path parameter that stores GH_StructurePath values and can only be edited through
' a text box in its context menu. The interactive getters always cancel.
' Menu_CustomSingleValueItem fills the box with the single stored path. While the user types, the
' text turns red when it does not parse. When Return is pressed, the persistent data is replaced
' by the parsed path, or left empty, and the solution is expired.
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Documentation
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_StructurePath
    Inherits GH_PersistentParam(Of GH_StructurePath)
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Data Path", "Path", "Contains a collection of data-tree paths", "Params", "Primitive"))
    End Sub
    Protected Overrides Function InstantiateT() As GH_StructurePath
      Return New GH_StructurePath()
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_StructurePath) As GH_GetterResult
      ' Returning cancel turns off interactive picking of a single value, so values can only be
      ' entered as text in the menu.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_StructurePath)) As GH_GetterResult
      ' Multiple values are refused the same way, with cancel.
      Return GH_GetterResult.cancel
    End Function
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DataPath_24x24
      End Get
    End Property
    ''' <summary>
    ''' Overridden with an empty body, so the base class adds nothing more to the prompt menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim text As String = ""
      ' The box is filled in only when exactly one path is stored. With zero or several paths it
      ' starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim first As GH_StructurePath = PersistentData.FirstItem(False)
        If (first IsNot Nothing) Then
          text = first.ToString()
        End If
      End If
      Dim item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' The key-down handler commits the value and the text-changed handler only gives colour
      ' feedback. Both parse with GH_StructurePath.CastFrom.
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, text, AddressOf Menu_SinglePathValueKeyDown, AddressOf Menu_SinglePathValueTextChanged, True, 200, True)
      Return item
    End Function
    Protected Sub Menu_SinglePathValueTextChanged(sender As GH_MenuTextBox, iText As String)
      ' An empty box counts as valid, because pressing Return then just clears the stored data.
      If (iText.Length = 0) Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        Dim path As New GH_StructurePath()
        If (path.CastFrom(iText)) Then
          CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Else
          ' Red shows text that CastFrom rejects. Nothing is stored until Return is pressed.
          CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = System.Drawing.Color.Red
        End If
      End If
    End Sub
    Protected Sub Menu_SinglePathValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Dim keyCode As Keys = e.KeyCode
      Select Case (keyCode)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
        Case Keys.Return
          e.Handled = True
          ' Cleared before parsing, so both empty and unparsable text leave the parameter with no
          ' persistent data.
          Me.PersistentData.Clear()
          Dim text As String = sender.Text
          If (text.Length > 0) Then
            Dim parsed As New GH_StructurePath()
            If (parsed.CastFrom(text)) Then
              Me.PersistentData.Append(parsed)
            End If
          End If
          ' With Shift or Control held the whole menu closes. Otherwise it stays open for more
          ' edits, while the solution is still expired.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          ExpireSolution(True)
      End Select
    End Sub
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Path parameter",
        .Description = "Represents a collection of Data Tree branch paths. Grasshopper stores data in hierarchical lists " &
        "not dissimilar to a branching tree structure. Every branch in the data tree is defined by a series of index integers. " &
        "<BR><BR>" & Environment.NewLine &
        "Path parameters are capable of storing persistent data. You can set the persistent records through " &
        "the parameter menu.",
        .ContactURI = "https://forum.example/"
      }
      html.AddRemark(
        "If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
        GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{56C9C942-791F-4eeb-A4F0-82B93F1C0909}")
      End Get
    End Property
  End Class
End Namespace
