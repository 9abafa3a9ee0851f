' Holds complex numbers as a parameter with expression support: stored values become parser
' variants and back, so an expression result can be turned into a complex value. The context menu
' offers one text box. Each edit checks the text by parsing it into a throwaway complex value and
' recolours the box. Pressing Enter records an undo event, clears the persistent data and stores
' the parsed value if parsing succeeds, then autosaves and expires the solution. The Rhino prompts
' gather nothing, and no multi-value menu item is built.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Complex
    Inherits GH_ExpressionParam(Of Types.GH_Complex)

    ''' <summary>
    ''' Creates a new complex parameter.
    ''' </summary>
    Public Sub New()
      MyBase.New("Complex", "C", "Represents a list of complex numbers", "Params", "Primitive")
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_Complex
      Return New Types.GH_Complex
    End Function

    ''' <summary>
    ''' Both prompt overrides return the nothing result at once, so no values are ever collected
    ''' from the Rhino command line.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Complex) As RMA.Rhino.IRhinoCommand.result
      Return RMA.Rhino.IRhinoCommand.result.nothing
    End Function

    Protected Overrides Function Prompt_Plural(ByVal value As List(Of Types.GH_Complex)) As RMA.Rhino.IRhinoCommand.result
      Return RMA.Rhino.IRhinoCommand.result.nothing
    End Function

    ''' <summary>
    ''' A null value becomes the parser's null variant rather than a complex variant.
    ''' </summary>
    Protected Overrides Function T2VAR(ByVal data As Types.GH_Complex) As Expressions.IGH_ParserVariant
      If data Is Nothing Then Return New VAR_Null
      Return New VAR_Complex(data)
    End Function
    ''' <summary>
    ''' A complex variant is rebuilt as a new GH_Complex. Any other numeric variant becomes a real
    ''' number with zero imaginary part, so 2.5 gives 2.5+0i. Null and non-numeric variants give
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function VAR2T(ByVal data As Expressions.IGH_ParserVariant) As Types.GH_Complex
      If data Is Nothing Then Return Nothing
      If data.VariantType = GH_VariantType.Complex Then
        Dim vt As VAR_Complex = DirectCast(data, VAR_Complex)
        Return New GH_Complex(CType(vt, GH_Complex))
      End If

      If data.IsNumeric = True Then
        Return New GH_Complex(data.VariantToDouble, 0)
      End If

      Return Nothing
    End Function


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ComplexParameter
      End Get
    End Property

    ''' <summary>
    ''' The box is prefilled only when exactly one persistent value exists; with zero or several
    ''' values it starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim init As String = ""
      If PersistentDataCount = 1 Then
        init = PersistentData(0).ToString
      End If

      Dim lbl As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' The KeyDown handler commits the entered value, while the TextChanged handler only
      ' validates it.
      Dim box As ToolStripTextBox = Menu_AppendGenericTextItem(lbl.DropDown, init, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleComplexValueTextChanged, True, 200, True)

      Return lbl
    End Function
    ''' <summary>
    ''' Empty text keeps the normal colour because committing it just clears the data.
    ''' </summary>
    Protected Sub Menu_SingleComplexValueTextChanged(ByVal sender As GH_MenuTextBoxCollection, ByVal iText As String)
      If iText.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      ' Validation parses into a discarded proxy. A red foreground marks text that FromString
      ' rejects, and nothing is stored here.
      Dim ghc As IGH_GooProxy = New GH_Complex(0, 0).EmitProxy
      If ghc.FromString(iText) = True Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub
    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          ' The undo record is taken before the data is cleared, so the previous values can be
          ' restored.
          Me.RecordPersistentDataEvent("Set complex")
          e.Handled = True
          ' Clearing happens before parsing, so pressing Enter on empty or unparsable text leaves
          ' the parameter with no persistent value.
          Me.ClearPersistentData()
          Dim txt As String = sender.Text
          If txt.Length > 0 Then
            Dim ghc As IGH_GooProxy = New GH_Complex(0, 0).EmitProxy

            If ghc.FromString(txt) = True Then
              ' A duplicate of the proxy's owner is stored rather than the owner object itself.
              Me.PersistentData.Add(DirectCast(ghc.ProxyOwner, GH_Complex).DuplicateNumber)
            End If
          End If

          ' Autosave and solution expiry run even when nothing was added.
          Me.TriggerAutoSave()
          Me.ExpireSolution(True)
        ' Escape closes the whole menu without changing the data.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub


    ''' <summary>
    ''' Returning Nothing means no multi-value menu item is offered.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      Return Nothing
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim Help As New GH_HtmlFormatter(Me)
      Help.Title = "Complex parameter"
      Help.Description = "Represents a list of complex numbers. Complex parameters are capable of storing persistent data. " & _
                         "You can set the persistent records through the parameter menu."
      Help.ContactURI = "support@contact.example"

      Help.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. " & _
                     "Note that expressions can result in invalid numbers. <BR> " & lf & "If the result of an expression is not a valid complex number, the corresponding " & _
                     "data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Help.AddRemark("Complex parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion " & _
                     "takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Help.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return Help.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{476C0CF8-BC3C-4f1c-A61A-6E91E1F8B91E}")
      End Get
    End Property
  End Class
End Namespace
