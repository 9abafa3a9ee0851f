' Holds GH_String values for a text parameter, accepting raw System.String input through
' PreferredCast. Its persistent records can only be set from the context menu, never by prompting.
' Menu_CustomSingleValueItem builds a text box seeded with the current single value and wires it
' to Menu_SingleStringValueKeyDown. That handler swaps the persistent data for the typed text and
' expires the solution. HtmlHelp_Source assembles the help page from a title, a description and
' two remarks.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Represents an GH_String parameter.
  ''' </summary>
  Public Class Param_String
    Inherits GH_PersistentParam(Of GH_String)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Text", "Txt", "Contains a collection of text fragments", "Params", "Primitive"))
    End Sub

#Region " Custom UI "

    ''' <summary>
    ''' Gives the base class an empty GH_String whenever it needs a new instance of the parameter's
    ''' type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    ''' <summary>
    ''' A direct String is wrapped without further conversion; every other input type returns
    ''' Nothing from here.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_String
      If TypeOf (data) Is String Then Return New GH_String(DirectCast(data, String))
      Return Nothing
    End Function

    ''' <summary>
    ''' Prompt the user to create a new instance of this parameter.
    ''' </summary>
    ''' <param name="value">New instance created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      ' Always cancel, so the prompt path never yields a value and users must use the menu to set
      ' data.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user to create one or more instances of this parameter.
    ''' </summary>
    ''' <param name="value">New instances created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      ' Same as the singular case: no list is ever filled, and cancel is returned unconditionally.
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_String_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim txt As String = ""
      ' Seeding happens only for exactly one stored value, e.g. a single "abc" prefills "abc",
      ' while zero or several values leave the box empty.
      If (Me.PersistentDataCount = 1) Then
        Dim param As GH_String = Me.PersistentData.FirstItem(False)
        If (param IsNot Nothing) Then
          txt = param.ToString
        End If
      End If
      ' Guards against ToString returning Nothing, so the text box always receives a real string.
      If (txt Is Nothing) Then
        txt = ""
      End If
      Dim toolstripMenuItem As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' The key handler is attached here; no text-changed handler is passed, so input is not
      ' validated while typing.
      GH_DocumentObject.Menu_AppendTextItem(toolstripMenuItem.DropDown, txt, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Me.Menu_SingleStringValueKeyDown), Nothing, True, 200, True)
      Return toolstripMenuItem
    End Function

    ''' <summary>
    ''' Handles Enter by committing the text and Escape by closing the whole menu; other keys are
    ''' left to the text box.
    ''' </summary>
    Protected Sub Menu_SingleStringValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True
          ' Existing persistent values are discarded first, so the result is at most one value,
          ' never an accumulation.
          Me.PersistentData.Clear()
          Dim text As String = sender.Text
          ' Empty input is not stored as an empty string; the parameter simply ends up with no
          ' persistent data.
          If text.Length > 0 Then
            Me.PersistentData.Append(New GH_String(text))
          End If
          ' Holding exactly Shift or exactly Control while pressing Enter closes the menu;
          ' otherwise it stays open for further edits.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          ' Expires the solution with a recompute request after every Enter, even when the data
          ' was merely cleared.
          Me.ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    ''' <summary>
    ''' Multiple values are edited in the base class's multiline text editor rather than a custom
    ''' control.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

    ''' <summary>
    ''' Builds the help page with GH_HtmlFormatter, adds two black-on-white remarks, and returns the
    ''' formatted HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {
           .Title = "Text parameter",
           .Description = "Represents a collection of Text fragments. " &
                     "String parameters are capable of storing persistent data. " &
                     "You can set the persistent records through the parameter menu.",
       .ContactURI = "https://support.example/"}

      html.AddRemark("Although expressions are capable of creating String data, the String parameter does not have in-build expression evaluators. " &
                     "If you want to compose Strings using expressions, you'll have to use the Expression Components (F(x), F(x,y), F(x,y,z) etc.)",
                     GUI.HTML.GH_HtmlFormatterPalette.Black,
                     GUI.HTML.GH_HtmlFormatterPalette.White)

      html.AddRemark("All Data (except null data) can be converted to Strings. " &
                     "Note that the conversion algorithms are typically provided by the individual class definitions (both Grasshopper, " &
                     "Rhino, OpenNurbs and DotNET classes) and may therefore behave in a useless fashion. " &
                     "If you need to specifically compose Strings, you should consider using Expression Components.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black,
                     GUI.HTML.GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()

    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Parsed from a fixed literal on each access, so the returned identifier never changes
        ' between calls.
        Return New Guid("{3EDE854E-C753-40eb-84CB-B48008F14FD4}")
      End Get
    End Property

  End Class
End Namespace
