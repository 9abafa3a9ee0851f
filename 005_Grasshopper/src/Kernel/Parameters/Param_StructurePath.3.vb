' Defines a parameter that holds data tree paths as GH_StructurePath values. The getter prompts
' always cancel and the prompt-more menu is emptied. Manual entry therefore goes only through the
' single-value text box. As the user types, its text is parsed with CastFrom and shown in red when
' parsing fails. Pressing Enter replaces all persistent data with the parsed path, if there is
' one, and expires the solution.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Rhino.Geometry
Imports GHC = Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_StructurePath
    Inherits GH_PersistentParam(Of GH_StructurePath)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("数据路径", "Path", "包含一组数据树路径", "参数", "初始"))
    End Sub
    
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides Function InstantiateT() As GH_StructurePath

      Return New GH_StructurePath()

    End Function

    ''' <summary>
    ''' Returning cancel means the getter prompts never produce values. The singular and plural
    ''' forms behave the same.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_StructurePath) As GH_GetterResult

      Return GH_GetterResult.cancel

    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_StructurePath)) As GH_GetterResult

      Return GH_GetterResult.cancel

    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DataPath_24x24
      End Get
    End Property
    ''' <summary>
    ''' An empty override removes whatever prompt items the base would add.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)

      ' Do not allow user input of paths

    End Sub
   
    ''' <summary>
    ''' The box is pre-filled only when exactly one persistent path exists. With zero paths, several
    ''' paths, or a Nothing first item, it starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem

      Dim previous_path As String = ""
      If PersistentDataCount = 1 Then
        Dim path As GH_StructurePath = PersistentData.FirstItem(False)
        If path IsNot Nothing Then
          previous_path = path.ToString()
        End If
      End If

      Dim item As New ToolStripMenuItem(String.Format("设置一个 {0}", TypeName))
      Menu_AppendTextItem(item.DropDown, previous_path, AddressOf Menu_SinglePathValueKeyDown, AddressOf Menu_SinglePathValueTextChanged, True, 200, True)
      Return item

    End Function

    ''' <summary>
    ''' Only the text colour changes here, and nothing is stored. Empty text counts as valid because
    ''' committing it simply clears the data.
    ''' </summary>
    Protected Sub Menu_SinglePathValueTextChanged(sender As GH_MenuTextBox, iText As String)

      If iText.Length = 0 Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If
      Dim path As New GH_StructurePath()
      If path.CastFrom(iText) Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If

    End Sub
    ''' <summary>
    ''' Enter clears persistent data before parsing, so empty or unparsable text leaves the
    ''' parameter with no persistent paths at all. The solution is expired after every Enter.
    ''' </summary>
    Protected Sub Menu_SinglePathValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True
          PersistentData.Clear()
          Dim text As String = sender.Text
          If text.Length > 0 Then
            Dim path As New GH_StructurePath()
            If path.CastFrom(text) Then
              PersistentData.Append(path)
            End If
          End If
          ' ModifierKeys is compared by equality, so the whole menu closes only when Shift alone
          ' or Control alone is held. Plain Enter, or Shift and Control together, leaves it open.
          If System.Windows.Forms.Control.ModifierKeys = Keys.Shift OrElse System.Windows.Forms.Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          ExpireSolution(True)
        ' Escape closes the menus without touching the data.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As New GHC.GH_HtmlFormatter(Me) With {
        .Title = "路径 参数",
        .Description = "表示数据树分支路径的集合。Grasshopper将数据存储在分层列表中，这种结构类似于分支树。数据树中的每个分支都由一系列索引整数定义。 <BR><BR>" & Environment.NewLine &
        "数据路径 可以存储持久数据，您可以通过参数菜单设置持久记录（内化数据）。",
        .ContactURI = "https://discourse.example/"
      }
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GHC.GH_HtmlFormatterPalette.Black, GHC.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat

    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{56C9C942-791F-4eeb-A4F0-82B93F1C0909}")
      End Get
    End Property

  End Class

End Namespace
