' Defines the integer parameter, which holds persistent integers, feeds its values through an
' optional expression, and lets users type values into its context menu. The variant conversions
' carry each value into the expression engine and back, and turn floating results into integers.
' The single-value and multi-value menu builders each attach a key handler. On Enter, that handler
' replaces the persistent data and then expires the solution, so downstream objects recompute. The
' viewport prompts always cancel, so typing into the menu is the only way to enter values by hand
' here.
Imports System.Windows.Forms
Imports System.Drawing
Imports System
Imports System.Collections.Generic

Imports GH_IO
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Base
Imports System.Drawing.Drawing2D

Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.Kernel.Parameters


  Public Class Param_Integer
    Inherits GH_ExpressionParam(Of GH_Integer)

#Region "Basic properties"
    Public Sub New()
      MyBase.New("Integer", "Int", "Represents a collection of Integer numbers", "Params", "Primitive")
    End Sub

    Protected Overrides Function InstantiateT() As GH_Integer
      Return New GH_Integer()
    End Function
    ''' <summary>
    ''' Only a boxed Integer is taken directly; returning Nothing leaves any other input to the base
    ''' class's general casting.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Integer
      If TypeOf data Is Integer Then Return New GH_Integer(DirectCast(data, Integer))
      Return Nothing
    End Function

    ''' <summary>
    ''' Integers cannot be picked in the viewport, so both prompt overrides report cancel and leave
    ''' the value untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Integer) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As System.Collections.Generic.List(Of GH_Integer)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' A null goo becomes an empty variant rather than Nothing, so the expression still receives an
    ''' argument.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(ByVal T As GH_Integer) As GH_Variant
      If T Is Nothing Then Return New GH_Variant

      Return New GH_Variant(T.Value)
    End Function
    ''' <summary>
    ''' Only int and double variants map back; any other variant type yields Nothing.
    ''' Convert.ToInt32 rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4, and a double
    ''' outside the Int32 range throws an OverflowException.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Integer
      If var Is Nothing Then Return Nothing

      If var.Type = GH_VariantType.int Then Return New GH_Integer(var._Int)
      If var.Type = GH_VariantType.double Then Return New GH_Integer(Convert.ToInt32(var._Double))
      Return Nothing
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Integer_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2E3AB970-8545-46bb-836C-1C11E5610BCE}")
      End Get
    End Property
#End Region

    ''' <summary>
    ''' The box is prefilled only when exactly one persistent value exists; with zero or several
    ''' values it starts blank.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim str As String = ""
      If PersistentDataCount = 1 Then str = Format(PersistentData(0))
      Dim Menu_Custom As New System.Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", TypeName))
      Dim TextBox As ToolStripTextBox = Menu_AppendGenericTextItem(Menu_Custom.DropDown, str, AddressOf Menu_SingleIntegerValueKeyDown, AddressOf Menu_SingleIntegerValueTextChanged, True, 200, True)
      Return Menu_Custom
    End Function
    ''' <summary>
    ''' This handler only colours the text and stores nothing. An empty string counts as valid,
    ''' which matches the key handler, where Enter on empty text simply clears the data.
    ''' </summary>
    Protected Sub Menu_SingleIntegerValueTextChanged(ByVal sender As GUI.GH_MenuTextBoxCollection, ByVal iText As String)
      If iText.Length = 0 Then
        sender.TextBoxItem.ForeColor = System.Drawing.SystemColors.WindowText
        Exit Sub
      End If

      ' A throwaway GH_Integer proxy is used only to test whether the text parses.
      Dim proxy As IGH_GooProxy = (New GH_Integer(0)).EmitProxy
      Dim success As Boolean = proxy.FromString(iText)

      If success Then
        sender.TextBoxItem.ForeColor = System.Drawing.SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = System.Drawing.Color.Red
        Exit Sub
      End If
    End Sub
    Protected Sub Menu_SingleIntegerValueKeyDown(ByVal sender As GUI.GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      If e.KeyCode = Keys.Enter Then
        e.Handled = True

        ' Data is cleared before parsing, so Enter on text that does not parse leaves the
        ' parameter with no persistent values at all.
        ClearPersistentData()
        Dim strData As String = sender.Text
        If strData.Length > 0 Then
          Dim proxy As IGH_GooProxy = (New GH_Integer(0)).EmitProxy

          If proxy.FromString(strData) Then
            ' The parsed value is copied into a new GH_Integer, so the stored item is not the
            ' proxy's owner object.
            PersistentData.Add(New GH_Integer(DirectCast(proxy.ProxyOwner, GH_Integer).Value))
          End If
        End If

        ' The check tests for equality, not a flag, so the menu closes only when exactly Shift or
        ' exactly Control is held; pressing Shift and Control together keeps it open.
        If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
        ExpireSolution(True)
      ElseIf e.KeyCode = Keys.Escape Then
        sender.CloseEntireMenuStructure()
      End If
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' The multi-line box is seeded from the current persistent data, so the user edits the
      ' existing list rather than retyping it.
      Dim TextBox As New GUI.GH_GenericDataMultiLineTextBox
      TextBox.SetTargetType(New GH_Integer)
      TextBox.SetValues(PersistentData)
      TextBox.Width = 200
      TextBox.Height = 250
      Dim Menu_Custom As New System.Windows.Forms.ToolStripMenuItem("Set Multiple Integers")
      Menu_AppendGenericCustomItem(Menu_Custom.DropDown, TextBox, AddressOf Menu_MultiIntegerValueKeyDown, True, -1, True)
      Return Menu_Custom
    End Function
    Protected Sub Menu_MultiIntegerValueKeyDown(ByVal sender As GUI.GH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      If e.KeyCode = Keys.Enter Then
        Dim TextBox As GUI.GH_GenericDataMultiLineTextBox = DirectCast(sender.Control, GUI.GH_GenericDataMultiLineTextBox)
        ' Enter replaces the whole list with whatever the box can parse, and the solution is
        ' expired afterwards so downstream objects see the new values.
        ClearPersistentData()
        PersistentData.AddRange(TextBox.GetValues(Of GH_Integer))
        If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then
          sender.CloseEntireMenuStructure()
        End If
        ExpireSolution(True)
      ElseIf e.KeyCode = Keys.Escape Then
        sender.CloseEntireMenuStructure()
      End If
    End Sub

#Region "HTML help"
    ''' <summary>
    ''' Builds the help page from a title, a description and three remarks, then returns it as
    ''' formatted HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim B As New GUI.HTML.GH_HtmlFormatter(Me)
      B.Title = "Integer parameter"
      B.Description = "Represents a collection of Integer numeric values. Integer parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      B.ContactURI = "support@developer.example"

      B.AddRemark("Integer values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " + Global_Proc.lf + "If the result of an expression is not a valid number, the corresponding data entry will be set to zero and a warning will be added to the parameter. The value will not be removed from the data set in order to avoid list mismaching down the line.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      B.AddRemark("Integer parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types) a rounding conversion takes place. When confronted with Strings, a textual evaluation is performed. All floating point input is rounded to the nearest integer value.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      B.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return B.HtmlFormat
    End Function
#End Region
  End Class

End Namespace
