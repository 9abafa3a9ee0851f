' Time parameter that stores GH_Time values on top of the persistent parameter base. PreferredCast
' wraps Date input directly, and prompting always cancels. Persistent data is edited from the
' context menu: a single-line box is checked as the user types by parsing it with a GH_Time
' proxy's FromString and is committed on Enter. The shared multiline editor handles several
' values.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents the Grasshopper Time parameter
  ''' </summary>
  Public Class Param_Time
    Inherits GH_PersistentParam(Of GH_Time)

    ''' <summary>
    ''' Initializes a new instance of the Param_Time class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("时间", "Time", "包含一组时间和日期", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Time
      Return New GH_Time()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Time
      If (TypeOf data Is Date) Then
        Return New GH_Time(CType(data, Date))
      Else
        Return Nothing
      End If
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Time) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Time)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The flags are combined with Or, so the parameter uses both the secondary and dropdown
        ' exposure settings.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Time_24x24
      End Get
    End Property
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim str As String = ""
      ' As with text, the box shows the current value only when exactly one persistent value
      ' exists.
      If (Me.PersistentDataCount = 1) Then
        Dim time As GH_Time = PersistentData.FirstItem(False)
        If (time IsNot Nothing) Then str = time.ToString()
      End If

      Dim item As New ToolStripMenuItem(String.Format("设置{0}(&S)", TypeName))
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, str, AddressOf Menu_SingleTimeValueKeyDown, AddressOf Menu_SingleTimeValueTextChanged, True, 200, True)
      Return item
    End Function
    Protected Sub Menu_SingleTimeValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)
      ' Empty text keeps the normal colour, because committing it simply clears the data.
      If iText.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        ' A fresh GH_Time proxy serves as a parser; text it cannot read turns the box red, but
        ' nothing is stored until Enter.
        Dim value As IGH_GooProxy = (New GH_Time).EmitProxy()
        If value.FromString(iText) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub
    Protected Sub Menu_SingleTimeValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True

          ' Data is cleared before parsing, so unparseable text leaves no persistent value rather
          ' than the previous one.
          Me.PersistentData.Clear()
          Dim txt As String = sender.Text
          If (txt.Length > 0) Then
            Dim value As IGH_GooProxy = (New GH_Time()).EmitProxy()
            If value.FromString(txt) Then
              ' The parsed value is read from the proxy's owner and wrapped in a new GH_Time.
              Me.PersistentData.Append(New GH_Time(DirectCast(value.ProxyOwner, GH_Time).Value))
            End If
          End If
          ' Listeners are notified of the persistent data change before the solution is expired.
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)

          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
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
            .Title = "时间(Time)参数",
            .Description = "表示一组时间和日期值。时间参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录.",
            .ContactURI = "https://forum.example/"
        }
      help.AddRemark("任何Grasshopper电池目前不使用时间参数。它们被包含在未来的功能中.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return help.HtmlFormat
    End Function

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{81DFFF08-0C83-4f1b-A358-14791D642D9E}")
      End Get
    End Property
  End Class
End Namespace
