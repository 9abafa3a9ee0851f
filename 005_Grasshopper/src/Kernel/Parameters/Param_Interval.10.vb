' Provides the Domain parameter, which holds GH_Interval values and lets a user enter them on the
' Rhino command line or through a text box in the parameter menu. Command-line entry runs
' Prompt_Plural, which repeatedly calls Prompt_Singular. Prompt_Singular asks for a start and then
' an end through Prompt_Number. Menu entry parses the typed text through a proxy emitted by a
' throwaway GH_Interval. The text-changed handler only recolours the box, while the key-down
' handler replaces the persistent data and expires the solution.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports My.Resources
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a persistent single or list of Interval objects.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{D1A28E95-CF96-4936-BF34-8BF142D731BF}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{825EA536-AEBB-41e9-AF32-8BAEB2ECB590}")>
  Public Class Param_Interval
    Inherits GH_PersistentParam(Of GH_Interval)

    ''' <summary>
    ''' Initializes a new instance of the Interval class, 
    ''' which is defined by its name, nickname, description, 
    ''' category and subcategory in the Grasshopper's toolbar.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain", "Domain", "Contains a collection of numeric domains", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Supplies a blank GH_Interval whenever the base class needs a fresh instance of the stored
    ''' type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Interval
      Return New GH_Interval()
    End Function

    ''' <summary>
    ''' Wraps a RhinoCommon Interval directly; any other input gets Nothing from this shortcut.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Interval
      If TypeOf (data) Is Interval Then Return New GH_Interval(CType(data, Interval))
      Return Nothing
    End Function

    ''' <summary>
    ''' Interval prompt
    ''' </summary>
    Protected Function Prompt_Number(prompt As String, ByRef value As Double, Optional [default] As Double = Double.NaN) As GH_GetterResult
      ' AcceptNothing is switched on only for a valid default, so with the NaN default the prompt
      ' offers neither a default number nor an empty answer.
      Dim gn As New GetNumber()
      gn.SetCommandPrompt(prompt)
      If RhinoMath.IsValidDouble([default]) Then
        gn.AcceptNothing(True)
        gn.SetDefaultNumber([default])
      End If

      Select Case gn.Get()
        Case GetResult.Number
          value = gn.Number()
          Return GH_GetterResult.success
        ' An empty answer hands the default back through value and reports accept rather than
        ' success.
        Case GetResult.Nothing
          value = [default]
          Return GH_GetterResult.accept
        ' Escape and any other input report cancel and leave value untouched.
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult
      Dim start As Double
      Dim [end] As Double

      ' An existing interval seeds both prompts with its ends; without one both defaults are NaN,
      ' so the start prompt has no default.
      If value IsNot Nothing Then
        start = value.Value.T0
        [end] = value.Value.T1
      Else
        start = Double.NaN
        [end] = Double.NaN
      End If

      Select Case Prompt_Number("Start of numeric domain", start, start)
        ' Accepting the start without typing ends the whole entry with accept and leaves value
        ' unchanged, even when a previous interval supplied a default.
        Case GH_GetterResult.accept
          Return GH_GetterResult.accept
        Case GH_GetterResult.cancel
          Return GH_GetterResult.cancel
        Case GH_GetterResult.success
          ' With no earlier interval the end default becomes start plus one, e.g. typing 3 for the
          ' start offers 4 as the end.
          If Double.IsNaN([end]) Then
            [end] = start + 1
          End If

          Select Case Prompt_Number("End of numeric domain", [end], [end])
            ' Either a typed or an accepted end builds the interval; the ends are kept in the
            ' order given, so an end below the start yields a descending domain.
            Case GH_GetterResult.accept, GH_GetterResult.success
              value = New GH_Interval(New Interval(start, [end]))
              Return GH_GetterResult.success
            Case Else
              Return GH_GetterResult.cancel
          End Select
      End Select

      ' Any result other than the three handled above ends as cancel.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult
      ' Intervals gathered so far; they reach the caller only if the loop ends with accept.
      Dim result As New List(Of GH_Interval)()

      Do
        ' Starting each round from Nothing means every start prompt has no default.
        Dim v As GH_Interval = Nothing

        Select Case Prompt_Singular(v)
          ' Cancelling at any point discards every interval gathered in this run.
          Case GH_GetterResult.cancel
            Return GH_GetterResult.cancel
          Case GH_GetterResult.accept
            ' Accept with nothing gathered counts as cancel; otherwise the intervals are appended
            ' to the list passed in, so value must already exist.
            If result.Count = 0 Then
              Return GH_GetterResult.cancel
            Else
              value.AddRange(result)
              Return GH_GetterResult.success
            End If
          Case GH_GetterResult.success
            result.Add(v)
        End Select
      Loop
    End Function

    ''' <summary>
    ''' Gets the exposure of this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The two exposure flags are combined bitwise.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return Res_ObjectIcons.Param_Interval_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim HTML As New GH_HtmlFormatter(Me) With {
      .Title = "Domain parameter",
      .Description = "Represents a collection of one-dimensional Domains. Domains are typically used to represent curve fragments and continuous numeric ranges. <BR> <BR> A domain consists of two numbers that indicate the limits of the domain, everything in between these number is part of the domain.",
      .ContactURI = "https://forum.example/"
      }
      HTML.AddRemark("Domains can instantiate themselves from numeric data. If the input (v) is a floating point or integer number, a new domain from zero to (v) will be created, even if (v) is zero or negative. Note that this can result in descending (backwards) domains.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Domains can instantiate themselves from all curve types. In these cases the curve domain is duplicated.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Domains can instantiate themselves from 2D Domains. In these cases the U component of the 2D Domain is duplicated.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return HTML.HtmlFormat()
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim strInterval As String = ""
      ' The text box is prefilled only when exactly one persistent item exists; with none or
      ' several it starts empty.
      If PersistentDataCount = 1 Then
        Dim ghInterval As GH_Interval = PersistentData.FirstItem(False)
        If ghInterval IsNot Nothing Then
          strInterval = ghInterval.ToString()
        End If
      End If

      Dim o As New ToolStripMenuItem($"Set {TypeName}")
      ' The key-down handler commits the text, while the text-changed handler only validates it.
      Menu_AppendTextItem(o.DropDown, strInterval, AddressOf Menu_SingleIntervalValueKeyDown, AddressOf Menu_SingleIntervalValueTextChanged, True, 200, True)
      Return o
    End Function

    Protected Sub Menu_SingleIntervalValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' An empty box is shown in the normal colour, since Enter on empty text simply clears the
      ' parameter.
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      ' The interval is a scratch object; only whether its proxy can parse the text matters, and
      ' the parsed result is discarded.
      Dim p = New GH_Interval(Nothing)
      Dim proxy = p.EmitProxy()
      Dim rs = proxy.FromString(text)
      If rs Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        ' Red marks text the proxy cannot parse.
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub

    Protected Sub Menu_SingleIntervalValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True
          ' Existing data is cleared before parsing, so empty or unparsable text leaves the
          ' parameter with no persistent value.
          PersistentData.Clear()
          Dim value = sender.Text

          If value.Length > 0 Then
            'Do parse.
            Dim p = New GH_Interval(Nothing)
            Dim proxy = p.EmitProxy()
            Dim rs = proxy.FromString(value)
            If rs Then
              ' A new GH_Interval built from the parsed Value is stored, not the scratch proxy
              ' owner itself.
              PersistentData.Append(New GH_Interval(CType(proxy.ProxyOwner, GH_Interval).Value))
            End If
          End If
          ' The object-changed event is raised whether or not parsing succeeded.
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' The menu closes only when exactly Shift or exactly Control is held; with neither, or
          ' with both, it stays open for further edits.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          ' Expiring the solution makes the document recompute with the new persistent data.
          ExpireSolution(True)
        ' Escape closes the menu without touching the data; other keys are ignored here.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
          Return
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Multiple values are edited in the base class's multiline text editor.
      Return MyBase.Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Gets the unique ID of this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier for this parameter type; a new Guid is built on each call, but always
        ' from the same string.
        Return New Guid("{15B7AFE5-D0D0-43e1-B894-34FCFE3BE384}")
      End Get
    End Property
  End Class
End Namespace
