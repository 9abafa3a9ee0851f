' Defines the integer parameter, which holds whole numbers and supports the expression
' post-processing provided by its expression-parameter base. Values come from command-line prompts
' or from menu text boxes, which are parsed through a GH_Integer proxy. T2VAR and VAR2T convert
' between stored integers and parser variants so expressions can read values and write results
' back. Non-integer numeric results are clamped to the Integer range and rounded. Menu edits clear
' the persistent data, add the parsed values and expire the solution.
Imports RMA.Rhino
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Attributes
Imports System

Namespace Grasshopper.Kernel.Parameters
   ''' <summary>
   ''' Parameter describing integer values.
   ''' </summary>
   Public Class Param_Integer
      Inherits GH_ExpressionParam(Of GH_Integer)

#Region " Constructors "

      ''' <summary>
      ''' Create a new IntegerParameter.
      ''' </summary>
      Public Sub New()
         MyBase.New("Integer", "Int", "Represents a list of Integer numbers", "Params", "Primitive")
      End Sub

#End Region

#Region " GUI and Prompt "

      Protected Overrides Function InstantiateT() As Types.GH_Integer
         Return New GH_Integer
      End Function

      ''' <summary>
      ''' Reads one integer from the command line. An existing ByRef instance is updated in place,
      ''' and a new GH_Integer is made only when the value is Nothing. Anything other than a number
      ''' reports cancel.
      ''' </summary>
      Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Integer) As IRhinoCommand.result

         Dim gi As New MRhinoGetInteger
         gi.SetCommandPrompt("New Integer value")
         Select Case gi.GetInteger()
            Case IRhinoGet.result.number
               If (value Is Nothing) Then
                  value = New GH_Integer(gi.Number)
               Else
                  value.Value = gi.Number
               End If
               Return IRhinoCommand.result.success
            Case Else
               Return IRhinoCommand.result.cancel
         End Select

      End Function

      ''' <summary>
      ''' Collects integers until Enter. For example, 4, 7, then Enter appends two items and returns
      ''' success. Enter at the first prompt, or Escape at any prompt, returns cancel, and numbers
      ''' already appended stay in the list.
      ''' </summary>
      Protected Overrides Function Prompt_Plural(ByVal value As System.Collections.Generic.List(Of Types.GH_Integer)) As IRhinoCommand.result

         Dim i As Integer
         Dim gi As New MRhinoGetInteger
         gi.AcceptNothing(True)

         i = 0
         Do

            i += 1
            If (i = 1) Then
               gi.SetCommandPrompt("Specify first Integer value")
            Else
               gi.SetCommandPrompt("Specify Integer value #" & i & " or press Enter to accept")
            End If

            Select Case gi.GetNumber()

               Case IRhinoGet.result.number
                  value.Add(New GH_Integer(gi.Number))

               Case IRhinoGet.result.nothing
                  If (i = 1) Then Return IRhinoCommand.result.cancel
                  Return IRhinoCommand.result.success

               Case Else
                  Return IRhinoCommand.result.cancel

            End Select
         Loop

      End Function

#Region " Expression stuff "


      ''' <summary>
      ''' A null item becomes a parser null variant rather than an error, so expressions still see
      ''' an entry at that position.
      ''' </summary>
      Protected Overrides Function T2VAR(ByVal data As GH_Integer) As IGH_ParserVariant
         If (data Is Nothing) Then Return New VAR_Null

         Return New VAR_Integer(data.Value)
      End Function

      ''' <summary>
      ''' Converts an expression result back to an integer. Nothing is returned for null or
      ''' non-numeric variants.
      ''' </summary>
      Protected Overrides Function VAR2T(ByVal data As IGH_ParserVariant) As GH_Integer
         If data Is Nothing Then Return Nothing

         ' Integer variants are copied directly, without going through Double.
         If data.VariantType = GH_VariantType.Integer Then
            Return New GH_Integer(DirectCast(data, VAR_Integer).Value)
         End If

         ' Other numeric variants are clamped before conversion so CInt cannot overflow. For
         ' example, 3e10 becomes Integer.MaxValue and -5e9 becomes Integer.MinValue. In-range
         ' values use CInt's round-half-to-even, so 2.5 gives 2 and 3.5 gives 4.
         If data.IsNumeric Then
            Dim d As Double = data.VariantToDouble
            If d <= Integer.MinValue Then Return New GH_Integer(Integer.MinValue)
            If d >= Integer.MaxValue Then Return New GH_Integer(Integer.MaxValue)

            Return New GH_Integer(CInt(d))
         End If

         Return Nothing

      End Function


#End Region


#End Region

#Region " Menu Creation "

      Public Overrides ReadOnly Property Exposure() As GH_Exposure
         Get
            Return GH_Exposure.primary
         End Get
      End Property

      Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
         Get
            Return My.Resources.Default_24x24_IntegerParameter
         End Get
      End Property

      Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
         Dim ts As String = ""

         ' The text box is pre-filled only when there is exactly one persistent record. With zero
         ' or several records it starts empty.
         If PersistentDataCount = 1 Then
            ts = Me.Format(PersistentData(0))
         End If

         Dim myMenu_Single As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
         Dim myMenu_Single_TextItem As ToolStripTextBox = Menu_AppendGenericTextItem(myMenu_Single.DropDown, ts, AddressOf Me.Menu_SingleIntegerValueKeyDown, AddressOf Me.Menu_SingleIntegerValueTextChanged, True, 200, True)

         Return myMenu_Single
      End Function

      ''' <summary>
      ''' Gives live feedback while typing: empty text and parseable text show the normal colour,
      ''' and text the GH_Integer proxy cannot parse turns red.
      ''' </summary>
      Protected Sub Menu_SingleIntegerValueTextChanged(ByVal sender As Grasshopper.GUI.GH_MenuTextBoxCollection, ByVal iText As String)
         If iText.Length = 0 Then
            sender.TextBoxItem.ForeColor = SystemColors.WindowText
            Return
         End If
         Dim gtp As IGH_GooProxy = (New GH_Integer(0)).EmitProxy()
         If gtp.FromString(iText) Then
            sender.TextBoxItem.ForeColor = SystemColors.WindowText
         Else
            sender.TextBoxItem.ForeColor = Color.Red
         End If

      End Sub
      ''' <summary>
      ''' Enter always clears the persistent data first. Empty or unparseable text therefore leaves
      ''' the parameter with no persistent records, while valid text leaves exactly one. The
      ''' solution is expired in every case. Escape closes the menu and changes nothing.
      ''' </summary>
      Protected Sub Menu_SingleIntegerValueKeyDown(ByVal sender As Grasshopper.GUI.GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
         Select Case e.KeyCode
            Case Keys.Enter
               e.Handled = True
               ClearPersistentData()

               Dim txt As String = sender.Text
               If (txt.Length > 0) Then
                  Dim gtp As IGH_GooProxy = (New GH_Integer(0)).EmitProxy()
                  If gtp.FromString(txt) Then
                     ' The parsed value is copied into a fresh GH_Integer taken from the proxy's
                     ' owner, and the proxy's object itself is not stored.
                     PersistentData.Add(New GH_Integer((DirectCast(gtp.ProxyOwner, GH_Integer)).Value))
                  End If
               End If
               Me.ExpireSolution(True)
            Case Keys.Escape
               sender.CloseEntireMenuStructure()
         End Select
      End Sub

      Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem

         Dim gtb As New GH_GenericDataMultiLineTextBox()
         gtb.SetTargetType(New GH_Integer)
         gtb.SetValues(PersistentData)
         gtb.Width = 200
         gtb.Height = 250

         Dim myMenu_Multi As New ToolStripMenuItem("Set Multiple Integers")
         Menu_AppendGenericCustomItem(myMenu_Multi.DropDown, gtb, AddressOf Me.Menu_MultiIntegerValueKeyDown, True, -1, True)

         Return myMenu_Multi

      End Function
      ''' <summary>
      ''' Enter replaces all persistent data with the values parsed from the multi-line box and
      ''' recomputes. Escape closes the whole menu without changes.
      ''' </summary>
      Protected Sub Menu_MultiIntegerValueKeyDown(ByVal sender As Grasshopper.GUI.GH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
         Select Case e.KeyCode
            Case Keys.Enter
               Dim gtb As GH_GenericDataMultiLineTextBox = DirectCast(sender.Control, GH_GenericDataMultiLineTextBox)

               ClearPersistentData()

               PersistentData.AddRange(gtb.GetValues(Of GH_Integer))
               Me.ExpireSolution(True)
            Case Keys.Escape
               sender.CloseEntireMenuStructure()
         End Select
      End Sub

      Protected Friend Overrides Function HtmlHelp_Source() As String

         Dim HTML_GH_Param As New GUI.HTML.GH_HtmlFormatter(Me)
         With HTML_GH_Param
            .Title = "Integer parameter"
            .Description = "Represents a list of Integer numeric values. Integer parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            .ContactURI = "contact@support.example"
            .AddRemark("Integer values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Global_Proc.lf & "If the result of an expression is not a valid number, the corresponding data entry will be set to zero and a warning will be added to the parameter. The value will not be removed from the data set in order to avoid list mismaching down the line.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            .AddRemark("Integer parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types) a rounding conversion takes place. When confronted with Strings, a textual evaluation is performed. All floating point input is rounded to the nearest integer value.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            .AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
         End With

         Return HTML_GH_Param.HtmlFormat

      End Function

#End Region

#Region " I/O "

      Public Overrides ReadOnly Property ComponentGuid() As System.Guid
         Get
            Return New Guid("{2E3AB970-8545-46bb-836C-1C11E5610BCE}")
         End Get
      End Property

#End Region

   End Class
End Namespace
