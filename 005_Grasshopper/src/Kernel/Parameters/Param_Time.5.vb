' Defines a persistent date-and-time parameter that is set only through its context menu, since
' both viewport prompts cancel. Raw Date values are wrapped directly. Typed text is parsed through
' the proxy that a blank GH_Time emits, both to validate the text while typing and to commit it on
' Enter. The committed value is copied out of the proxy's owner into a new GH_Time and stored as
' the only persistent value. The change is then announced as a persistent-data event, followed by
' a solution expiry.
Imports System
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Time
    Inherits GH_PersistentParam(Of GH_Time)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Time", "Time", "Contains a collection of times and dates", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Time
      Return New GH_Time
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Time
      ' Only a Date is wrapped here. Any other type returns Nothing from this path.
      If TypeOf data Is Date Then Return New GH_Time(CType(data, Date))
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Time) As GH_GetterResult
      ' No interactive getter exists for times, so both prompts cancel.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Time)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region "Properties"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Time_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim myValue As String = ""

      ' The box is prefilled only when exactly one persistent time exists; otherwise it starts
      ' empty.
      If (Me.PersistentDataCount = 1) Then
        Dim first As GH_Time = Me.PersistentData.FirstItem(False)
        If (Not (first) Is Nothing) Then
          myValue = first.ToString()
        End If
      End If

      Dim item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Attaches a commit handler for key-down and a live validation handler for text changes.
      Dim myTextBox As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(item.DropDown, myValue, AddressOf Me.Menu_SingleTimeValueKeyDown, AddressOf Me.Menu_SingleTimeValueTextChanged, True, 200, True)

      Return item
    End Function
    Protected Sub Menu_SingleTimeValueTextChanged(ByVal sender As GUI.GH_MenuTextBox, ByVal iText As String)
      ' An empty box shows in the normal color, because committing it only clears the data.
      If iText.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        ' A blank time's proxy does the parsing. FromString reports whether the text is a valid
        ' time, and a failure turns the text red.
        Dim x As IGH_GooProxy = New GH_Time().EmitProxy()
        If x.FromString(iText) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub
    Protected Sub Menu_SingleTimeValueKeyDown(ByVal sender As GUI.GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Enter
          e.Handled = True
          ' Data is cleared before parsing. Text that fails to parse therefore leaves the
          ' parameter empty rather than keeping the old time.
          Me.PersistentData.Clear()

          Dim myText As String = sender.Text
          If myText.Length > 0 Then
            Dim gg As IGH_GooProxy = New GH_Time().EmitProxy()
            If (gg.FromString(myText)) Then
              ' After a successful parse, the proxy's owner holds the parsed time. Its Value is
              ' copied into a new GH_Time, so the stored item is separate from the object used for
              ' parsing.
              Me.PersistentData.Append(New GH_Time(DirectCast(gg.ProxyOwner, GH_Time).Value))
            End If
          End If

          ' The persistent-data change event is raised before the menu closes and before the
          ' solution expires, even when nothing was stored.
          OnObjectChanged(GH_ObjectEventType.PersistentData)

          ' Only Shift alone or Control alone closes the whole menu; a plain Enter keeps it open.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then
            sender.CloseEntireMenuStructure()
          End If

          Me.ExpireSolution(True)
          Exit Select
        Case Keys.Escape
          ' Escape closes the menus and leaves persistent data untouched.
          sender.CloseEntireMenuStructure()
          Exit Select
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' Several times are edited in the shared multiline editor supplied by the base class.
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

#Region "Help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Time parameter"
      html.Description = "Represents a collection of Time and Date values. Time parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "support@maker.example"
      html.AddRemark("Time parameters are currently not used in any Grasshopper components. They are included for future functionality.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier linking saved documents to this parameter type; it must stay unchanged.
        Return New Guid("{81DFFF08-0C83-4f1b-A358-14791D642D9E}")
      End Get
    End Property
  End Class

End Namespace
