' Defines a persistent text parameter. Raw .NET strings are wrapped directly, and there is no
' viewport prompt; values are set from the context menu instead. That menu offers a single-line
' text box for one value and the shared multiline editor for several. The single-line box is
' prefilled from the current value. On Enter it replaces all persistent data and expires the
' solution.
Imports System.Drawing

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports System.Windows.Forms
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_String
    Inherits GH_PersistentParam(Of GH_String)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Text", "Txt", "Contains a collection of text fragments", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_String
      ' Only a String is wrapped here. Every other type returns Nothing from this path.
      If TypeOf data Is String Then Return New GH_String(CType(data, String))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      ' No interactive getter exists for text, so both prompts cancel at once.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region "Properties"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_String_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim value As String = ""

      ' The box is prefilled only when exactly one persistent value exists. With zero or several
      ' values it starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim first As GH_String = Me.PersistentData.FirstItem(False)
        If (Not (first) Is Nothing) Then
          value = first.ToString()
        End If
      End If

      ' Guards against ToString returning Nothing, so the text box always receives a string.
      If (value Is Nothing) Then value = ""

      Dim section As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Only a key-down handler is attached; no text-changed validator is passed, since any string
      ' is accepted.
      Dim myTextBox As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(section.DropDown, value, AddressOf Me.Menu_SingleStringValueKeyDown, Nothing, True, 200, True)

      Return section
    End Function

    Protected Sub Menu_SingleStringValueKeyDown(ByVal sender As GUI.GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Enter
          e.Handled = True
          ' Clearing first makes the typed value replace all previous records. An empty box leaves
          ' the parameter with no persistent data at all.
          Me.PersistentData.Clear()

          Dim value As String = sender.Text
          If (value.Length > 0) Then
            Me.PersistentData.Append(New GH_String(value))
          End If

          ' Only Shift alone or Control alone closes the whole menu. A plain Enter keeps it open,
          ' and because the test is equality, Shift+Control together also keeps it open.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then
            sender.CloseEntireMenuStructure()
          End If

          ' Expiring with recompute set starts a new solution that uses the new value.
          Me.ExpireSolution(True)
          Exit Select
        Case Keys.Escape
          ' Escape closes the menus without touching persistent data.
          sender.CloseEntireMenuStructure()
          Exit Select
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Several values are edited in the shared multiline editor supplied by the base class.
      Return Menu_CreateMultilineTextEditItem()
    End Function
#End Region

#Region "Help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Text parameter"
      html.Description = "Represents a collection of Text fragments. String parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "support@maker.example"
      html.AddRemark("Although expressions are capable of creating String data, the String parameter does not have in-build expression evaluators. If you want to compose Strings using expressions, you'll have " & _
      "to use the Expression Components (F(x), F(x,y), F(x,y,z) etc.)", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("All Data (except null data) can be converted to Strings. Note that the conversion algorithms are typically provided by the individual class definitions (both Grasshopper, " & _
      "Rhino, OpenNurbs and DotNET classes) and may therefore behave in a useless fashion. If you need to specifically compose Strings, you should consider using Expression Components.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier linking saved documents to this parameter type; it must stay unchanged.
        Return New Guid("{3EDE854E-C753-40eb-84CB-B48008F14FD4}")
      End Get
    End Property
  End Class

End Namespace
