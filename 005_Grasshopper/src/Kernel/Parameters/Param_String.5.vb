' Text parameter that stores GH_String values on top of the persistent parameter base.
' PreferredCast wraps raw String input directly, and both prompt methods cancel, so there is no
' interactive picker. Persistent data is edited from the context menu, either in a single-line
' text box committed by Menu_SingleStringValueKeyDown or in the shared multiline editor for
' several values.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Grasshopper String parameter
  ''' </summary>
  Public Class Param_String
    Inherits GH_PersistentParam(Of GH_String)

    ''' <summary>
    ''' Initializes a new instance of the Param_String class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("文本", "Txt", "包含一组文本片段", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    ''' <summary>
    ''' Only a plain String is wrapped here; every other input type returns Nothing from this
    ''' override.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_String
      If (TypeOf data Is String) Then
        Return New GH_String(CType(data, String))
      Else
        Return Nothing
      End If
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      ' Prompting always cancels, so values come only from wires or the menu editors.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_String_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim str As String = ""
      ' The box is prefilled only when there is exactly one persistent value; zero or several
      ' values start with an empty box.
      If (Me.PersistentDataCount = 1) Then
        Dim text As GH_String = PersistentData.FirstItem(False)
        If (text IsNot Nothing) Then str = text.ToString
      End If
      ' Guards against ToString returning Nothing so the text box always gets a string.
      If (str Is Nothing) Then str = ""

      Dim item As New ToolStripMenuItem(String.Format("设置{0}(&S)", TypeName))
      ' No text-changed handler is passed, because any text is a valid string.
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, str, AddressOf Menu_SingleStringValueKeyDown, Nothing, True, 200, True)
      Return item
    End Function
    Protected Sub Menu_SingleStringValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True

          ' Enter replaces all persistent data with at most one value. For example, two stored
          ' values followed by typing "abc" leave just "abc", while empty text leaves the data
          ' empty.
          Me.PersistentData.Clear()
          Dim txt As String = sender.Text
          If (txt.Length > 0) Then Me.PersistentData.Append(New GH_String(txt))

          ' With Shift or Control held, the whole menu closes; plain Enter applies the value and
          ' keeps the menu open.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
          Me.ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure()
          Return
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {
            .Title = "文本(Text)参数",
            .Description = "表示一组文本片段。文本参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录.",
            .ContactURI = "https://forum.example/"
        }
      help.AddRemark("虽然表达式能够创建字串数据，但文本参数没有内建表达式求值器。若要使用表达式组合字符串，则必须使用表达式电池(F(x), F(x,y), F(x,y,z) 等)", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("全部数据(空值数据除外)都可以转换为字串。请注意，转换算法通常由单独的类定义(Grasshopper，Rhino，OpenNurbs和DotNET类)提供，因此可能会以无效的方式表现。若你需要专门撰写字串，你应考虑使用表达式电池.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return help.HtmlFormat
    End Function

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3EDE854E-C753-40eb-84CB-B48008F14FD4}")
      End Get
    End Property
  End Class
End Namespace
