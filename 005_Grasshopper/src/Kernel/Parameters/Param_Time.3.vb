' Defines a time-and-date parameter that holds GH_Time goo; raw DateTime values are wrapped
' directly, and its menu offers a one-line text editor. Text is checked by passing it to the
' FromString method of a proxy emitted by a fresh GH_Time. Pressing Enter repeats that parse,
' stores the parsed value, raises a persistent-data change and expires the solution. The
' multi-value menu item uses the shared multiline text editor.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Represents an GH_Time parameter.
  ''' </summary>
  Public Class Param_Time
    Inherits GH_PersistentParam(Of GH_Time)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Time", "Time", "Contains a collection of times and dates", "Params", "Primitive"))
    End Sub

#Region " Custom UI "

    Protected Overrides Function InstantiateT() As GH_Time
      Return New GH_Time()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Time
      ' Only a boxed DateTime is wrapped here; every other type returns Nothing.
      If TypeOf (data) Is DateTime Then Return New GH_Time(DirectCast(data, DateTime))
      Return Nothing
    End Function

    ''' <summary>
    ''' Prompt the user to create a new instance of this parameter.
    ''' </summary>
    ''' <param name="value">New instance created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Time) As GH_GetterResult
      ' No picker is shown; the call reports cancel and leaves value untouched.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user to create one or more instances of this parameter.
    ''' </summary>
    ''' <param name="value">New instances created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Time)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Time_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim txt As String = ""
      ' The box is prefilled with the time text only when exactly one persistent value exists;
      ' otherwise it starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim param As GH_Time = Me.PersistentData.FirstItem(False)
        If (param IsNot Nothing) Then
          txt = param.ToString
        End If
      End If
      Dim toolstripMenuItem As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      GH_DocumentObject.Menu_AppendTextItem(toolstripMenuItem.DropDown, txt, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Me.Menu_SingleTimeValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Me.Menu_SingleTimeValueTextChanged), True, 200, True)
      Return toolstripMenuItem
    End Function

    Protected Sub Menu_SingleTimeValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)
      If (iText.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If
      ' The proxy of a throwaway GH_Time does the parsing, so typing never changes the persistent
      ' data.
      If Not New GH_Time().EmitProxy().FromString(iText) Then
        sender.TextBoxItem.ForeColor = Color.Red
      Else
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      End If
    End Sub

    Protected Sub Menu_SingleTimeValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True
          ' The data is cleared first, so empty or unparseable text leaves the parameter with no
          ' persistent time.
          Me.PersistentData.Clear()
          Dim text As String = sender.Text
          If text.Length > 0 Then
            ' After a successful FromString, the value is read from the proxy's owner, cast to
            ' GH_Time, and wrapped in a new GH_Time for storage.
            Dim boxContents As IGH_GooProxy = New GH_Time().EmitProxy()
            If boxContents.FromString(text) Then
              PersistentData.Append(New GH_Time(DirectCast(boxContents.ProxyOwner, GH_Time).Value))
            End If
          End If
          ' The change event is raised even when the text was empty or failed to parse and nothing
          ' was stored.
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' Holding Shift or Control closes the whole menu; a plain Enter keeps it open.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          Me.ExpireSolution(True)
        Case Keys.Escape
          ' Escape closes the menu without changing the persistent data.
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    ''' <summary>
    ''' For several values the menu offers the base class's multiline text editor instead of a
    ''' single box.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

    ''' <summary>
    ''' The help page has a title, a description and one remark, all passed through the HTML
    ''' formatter.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {
           .Title = "Time parameter",
           .Description = "Represents a collection of Time and Date values. " &
                     "Time parameters are capable of storing persistent data. " &
                     "You can set the persistent records through the parameter menu.",
       .ContactURI = "https://support.example/"}


      html.AddRemark("Time parameters are currently not used in any Grasshopper components. They are included for future functionality.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black,
                     GUI.HTML.GH_HtmlFormatterPalette.White)


      Return html.HtmlFormat()

    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{81DFFF08-0C83-4f1b-A358-14791D642D9E}")
      End Get
    End Property

  End Class
End Namespace
