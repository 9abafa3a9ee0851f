' Implements a text parameter that stores GH_String values, wraps incoming System.String objects,
' and refuses interactive prompting because both prompt overrides return cancel. Persistent values
' are set only through the context menu. The single-value item shows a text box prefilled from the
' current value. Its KeyDown handler replaces the persistent data on Enter and then expires the
' solution so the new value is used. Several values go through the base class's multiline editor.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Provides a Parameter Type for Grasshopper Strings.
  ''' </summary>
  Public Class Param_String
    Inherits GH_PersistentParam(Of GH_String)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Text", "Txt", "Contains a collection of text fragments", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Supplies the blank GH_String the base class asks for when it needs a fresh, empty value of
    ''' this parameter's type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    ''' <summary>
    ''' Only a plain System.String is wrapped here; any other object makes this override return
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_String
      If TypeOf (data) Is String Then Return New GH_String(DirectCast(data, String))
      Return Nothing
    End Function

    ''' <summary>
    ''' Returning cancel means an interactive pick never produces data, so values come only from the
    ''' menu items below.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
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
      Dim str_val = ""
      ' The text box is prefilled only when exactly one persistent value exists; with zero or,
      ' say, two stored strings it starts empty.
      If Me.PersistentDataCount = 1 Then
        Dim d = Me.PersistentData.FirstItem(False)
        If d IsNot Nothing Then str_val = d.ToString()
      End If
      ' ToString may hand back Nothing, so it is normalised to an empty string before it reaches
      ' the text box.
      If str_val Is Nothing Then str_val = ""

      Dim menu As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      GH_DocumentObject.Menu_AppendTextItem(menu.DropDown, str_val, AddressOf Menu_SingleStringValueKeyDown, Nothing, True, 200, True)
      Return menu
    End Function

    ''' <summary>
    ''' Enter commits the typed text as the sole persistent value; Escape closes the menu without
    ''' touching the data.
    ''' </summary>
    Protected Sub Menu_SingleStringValueKeyDown(sender As GH_MenuTextBox, e As Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Windows.Forms.Keys.Enter
          e.Handled = True
          ' Clearing first turns Enter into a replace rather than an append, and an empty text box
          ' leaves the parameter with no persistent data at all.
          Me.PersistentData.Clear()
          Dim add_str = sender.Text
          If add_str.Length > 0 Then
            Me.PersistentData.Append(New GH_String(add_str))
          End If
          ' The menu closes only when exactly Shift or exactly Control is held; plain Enter keeps
          ' it open, and Shift+Control together matches neither comparison.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then sender.CloseEntireMenuStructure()
          ' ExpireSolution(True) expires this object and asks for a new solution, which is how the
          ' edited value reaches downstream objects.
          Me.ExpireSolution(True)
        Case Windows.Forms.Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#Region "UI elements"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Text parameter"
      html.Description = "Represents a collection of Text fragments. String parameters are capable of " +
                         "storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "https://discourse.example/"

      html.AddRemark("Although expressions are capable of creating String data, the String parameter does not have " +
                     "in-build expression evaluators. If you want to compose Strings using expressions, you'll have to use the " +
                     "Expression Components (F(x), F(x,y), F(x,y,z) etc.)",
                     GH_HtmlFormatterPalette.Black,
                     GH_HtmlFormatterPalette.White)

      html.AddRemark("All Data (except null data) can be converted to Strings. Note that the conversion algorithms " +
                     "are typically provided by the individual class definitions (both Grasshopper, Rhino, OpenNurbs " +
                     "and DotNET classes) and may therefore behave in a useless fashion. " +
                     "If you need to specifically compose Strings, you should consider using Expression Components.",
                     GH_HtmlFormatterPalette.Black,
                     GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
    ''' <summary>
    ''' Gets the Guid of to use as a component.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A new Guid is built on each call, but it is always parsed from the same literal, so
        ' every call returns the same identifier.
        Return New Guid("{3EDE854E-C753-40eb-84CB-B48008F14FD4}")
      End Get
    End Property

#End Region

  End Class

End Namespace
