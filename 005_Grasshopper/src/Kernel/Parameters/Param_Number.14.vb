' Defines the numeric parameter that stores double-precision values as GH_Number items, with an
' optional post-processing expression supplied by its GH_ExpressionParam base. Incoming Double and
' Integer values are wrapped directly, and GH_Variant conversion lets expression results flow back
' into GH_Number. Persistent values are edited through two menu entries: a single-line text box
' whose colour shows whether the text parses, and a multi-line box for lists. Both Enter handlers
' clear the persistent data, refill it from the text, optionally close the menu and then expire
' the solution.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Number : Inherits GH_ExpressionParam(Of GH_Number)

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the Number parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Number", "Num", "Represents a collection of double precision floating point numbers", "Params", "Primitive")
      ' Starts with no expression set.
      m_sExpression = Nothing
    End Sub
#End Region

#Region "Casting"
    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      ' Only boxed Double and Integer values are handled here. Other numeric types such as Single
      ' or Long do not match these TypeOf tests and return Nothing from this method.
      If TypeOf data Is Double Then
        Return New GH_Number(DirectCast(data, Double))
      End If
      If TypeOf data Is Integer Then
        Return New GH_Number(CDbl(DirectCast(data, Integer)))
      End If

      Return Nothing
    End Function
#End Region

#Region "Pickboxes"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      ' Returns Nothing. Unlike the geometry parameters, no viewport getter is invoked for
      ' numbers.
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Return Nothing
    End Function
#End Region

#Region "Variant Casting"
    Protected Overrides Function ConvertT2Var(ByVal T As GH_Number) As GH_Variant
      ' A missing number becomes an empty GH_Variant instead of raising an error.
      If (T Is Nothing) Then
        Return New GH_Variant
      Else
        Return New GH_Variant(T.Value)
      End If
    End Function

    Protected Overrides Function ConvertVar2T(ByVal [var] As GH_Variant) As GH_Number
      ' Only double and integer variants convert back, and any other variant type yields Nothing.
      ' For example, an integer variant holding 3 becomes GH_Number 3.0.
      Select Case [var].Type
        Case GH_VariantType.gh_dbl
          Return New GH_Number([var]._Double)
        Case GH_VariantType.gh_int
          Return New GH_Number([var]._Int)
        Case Else
          Return Nothing
      End Select
    End Function
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Number_24x24
      End Get
    End Property
#End Region

#Region "Menu additions"
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim StartText As String = ""
      ' The text box is prefilled only when exactly one persistent value exists. With zero or
      ' several values it opens empty.
      If (PersistentDataCount = 1) Then
        StartText = PersistentData(0).ToString
      End If

      Dim menu_item As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      Dim textbox As ToolStripTextBox = GH_DocumentObject.Menu_AppendGenericTextItem(menu_item.DropDown, StartText, New GH_MenuTextBoxCollection.KeyDownEventHandler(AddressOf Menu_SingleDoubleValueKeyDown), New GH_MenuTextBoxCollection.TextChangedEventHandler(AddressOf Menu_SingleDoubleValueTextChanged), True, 200, True)

      Return menu_item
    End Function
    Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As GH_MenuTextBoxCollection, ByVal iText As String)
      ' Empty text keeps the normal colour, because pressing Enter on empty text simply clears the
      ' persistent data.
      If (iText.Length = 0) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        ' A throwaway GH_Number proxy is used only to test whether the text parses. The result
        ' only sets the text colour, red on failure, and nothing is stored.
        Dim Proxy As IGH_GooProxy = (New GH_Number(0)).EmitProxy
        Dim success As Boolean = Proxy.FromString(iText)
        If (success) Then
          DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Else
          DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
        End If
      End If
    End Sub
    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          ' Enter is pressed, kill the request and parse the supplied value if it's not empty.
          e.Handled = True
          ' Persistent data is cleared before parsing. As a result, empty or unparsable text
          ' leaves the parameter with no persistent value instead of keeping the old one.
          ClearPersistentData()

          Dim sTextLine As String = sender.Text
          If (sTextLine.Length > 0) Then
            Dim Proxy As IGH_GooProxy = (New GH_Number(0)).EmitProxy
            Dim success As Boolean = Proxy.FromString(sTextLine)
            If (success) Then
              ' The parsed value lives in the proxy's owner, and the result of DuplicateNumber on
              ' that owner is what gets stored.
              PersistentData.Add(DirectCast(Proxy.ProxyOwner, GH_Number).DuplicateNumber)
            End If
          End If

          ' The test is for equality, so the menu closes only when Shift alone or Control alone is
          ' held. With no modifier, or with both held, the menu stays open.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()

          ' The solution is expired whether or not a value was stored, because clearing the data
          ' is itself a change.
          ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim TextBox As New GH_GenericDataMultiLineTextBox
      TextBox.SetTargetType(New GH_Number)
      TextBox.SetValues(PersistentData)
      TextBox.Width = 200
      TextBox.Height = 250

      Dim item As New ToolStripMenuItem("Set Multiple Numbers")
      Menu_AppendGenericCustomItem(item.DropDown, TextBox, AddressOf Menu_MultiIntegerValueKeyDown, True, -1, True)
      Return item
    End Function

    Protected Sub Menu_MultiIntegerValueKeyDown(ByVal sender As GH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim textbox As GH_GenericDataMultiLineTextBox = CType(sender.Control, GH_GenericDataMultiLineTextBox)

          ClearPersistentData()
          ' The list is replaced wholesale by whatever values the text box yields, so lines
          ' removed from the text drop out of the persistent data.
          PersistentData.AddRange(textbox.GetValues(Of GH_Number))

          ' Uses the same close rule as the single-value handler: exactly Shift or exactly Control
          ' closes the whole menu.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
          ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

#End Region

#Region "HTML help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Double parameter"
      html.Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@mail.example"
      html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & lf & "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function
#End Region

#Region "IGH_Goo Identity Methods"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
      End Get
    End Property
#End Region
  End Class
End Namespace
