' Provides the Domain parameter for GH_Interval data, with command-line entry and two menu
' editors. Prompt_Plural loops over Prompt_Singular, which asks for a start and then an end
' through Prompt_Number. An accepted empty start ends the loop. The single-value menu box checks
' its text on every change and, on Enter, parses it into the persistent data. The multi-value box
' turns its contents into intervals on Enter. Both Enter handlers clear the persistent data first
' and then expire the solution.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints
Imports Rhino.Geometry
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Interval
    Inherits GH_PersistentParam(Of GH_Interval)

#Region "Basic properties"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain", "Domain", "Represents a collection of numeric Domains", "Params", "Primitive"))
    End Sub
    ''' <summary>
    ''' Blank instance the base class uses when it needs a new GH_Interval.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Interval
      Return New GH_Interval()
    End Function
    ''' <summary>
    ''' Only a RhinoCommon Interval is wrapped here; anything else returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Interval
      If TypeOf data Is Interval Then Return New GH_Interval(DirectCast(data, Interval))
      Return Nothing
    End Function
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed type identifier, built from the same string on every call.
        Return New Guid("{15B7AFE5-D0D0-43e1-B894-34FCFE3BE384}")
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Asks for one number on the command line. With a valid default, pressing Enter keeps it.
    ''' With NaN there is no default, so a typed number succeeds, Enter reports accept and anything
    ''' else cancels.
    ''' </summary>
    Protected Overloads Function Prompt_Number(ByVal prompt As String, ByRef value As Double, Optional ByVal [default] As Double = Double.NaN) As GH_GetterResult
      Dim gn As New GetNumber()
      gn.SetCommandPrompt(prompt)
      gn.AcceptNothing(True)
      If Rhino.RhinoMath.IsValidDouble([default]) Then
        gn.SetDefaultNumber([default])
      End If

      Dim rc As Rhino.Input.GetResult = gn.Get()
      Select Case rc
        Case Rhino.Input.GetResult.Nothing
          ' With the NaN default, value comes back as NaN, so callers must read the result code
          ' before using value.
          value = [default]
          Return GH_GetterResult.accept
        Case Rhino.Input.GetResult.Number
          value = gn.Number()
          Return GH_GetterResult.success
        Case Else
          ' Escape and other input cancel without writing value.
          Return GH_GetterResult.cancel
      End Select
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult
      Dim t0 As Double, t1 As Double
      ' The ends of an existing interval become the defaults for both prompts; with none, both
      ' start as NaN.
      If value IsNot Nothing Then
        t0 = value.Value.T0
        t1 = value.Value.T1
      Else
        t0 = Double.NaN
        t1 = Double.NaN
      End If

      Select Case Prompt_Number("Start of numeric domain", t0, t0)
        ' Success has an empty branch, so execution drops out of the Select and goes on to the end
        ' prompt.
        Case GH_GetterResult.success
        ' An empty start finishes input with accept, even when an existing interval offered a
        ' default, and value is left as it was.
        Case GH_GetterResult.accept
          Return GH_GetterResult.accept
        Case Else 'cancel
          Return GH_GetterResult.cancel
      End Select

      ' Without a previous end the default is one past the start, e.g. start 2.5 offers 3.5, so an
      ' empty end answer always has a number to fall back on.
      If Double.IsNaN(t1) Then t1 = t0 + 1.0
      Select Case Prompt_Number("End of numeric domain", t1, t1)
        Case GH_GetterResult.success : ' ok
        ' Accept keeps the default end computed above.
        Case GH_GetterResult.accept  : ' ok
        Case Else : Return GH_GetterResult.cancel
      End Select

      ' The ends stay in the order entered, so an end smaller than the start gives a descending
      ' interval.
      value = New GH_Interval(New Interval(t0, t1))
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult
      Dim vals As New List(Of GH_Interval)()
      While True
        ' Reset each round, so every start prompt has no default and an empty answer there ends
        ' the list.
        Dim val As GH_Interval = Nothing
        Select Case Prompt_Singular(val)
          Case GH_GetterResult.success : vals.Add(val)
          ' GoTo leaves the endless While loop; cancel instead abandons every interval gathered.
          Case GH_GetterResult.accept : GoTo done
          Case GH_GetterResult.cancel : Return GH_GetterResult.cancel
        End Select
      End While
done:
      ' Ending with no interval entered counts as cancel and leaves value untouched.
      If vals.Count = 0 Then Return GH_GetterResult.cancel

      ' The gathered intervals replace the incoming list, which the caller passes as Nothing.
      value = vals
      Return GH_GetterResult.success
    End Function

#Region "HTML help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Builds the help page from a title and description, then adds one remark per casting rule.
      Dim B As New GUI.HTML.GH_HtmlFormatter(Me)
      B.Title = "Domain parameter"
      B.Description = "Represents a collection of one-dimensional Domains (or 'intervals'). Domains are typically used to represent curve fragments and continuous numeric ranges. <BR> <BR> A domain consists of two numbers that indicate the limits of the domain, everything in between these number is part of the domain."
      B.ContactURI = "support@developer.example"
      B.AddRemark("Domains can instantiate themselves from numeric data. If the input (v) is a floating point or integer number, a new domain from zero to (v) will be created, even if (v) is zero or negative. Note that this can result in descending intervals.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      B.AddRemark("Domains can instantiate themselves from all curve types. In these cases the curve domain is duplicated.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      B.AddRemark("Domains can instantiate themselves from 2D Domains. In these cases the U component of the 2D Domain is duplicated.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      B.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return B.HtmlFormat
    End Function
#End Region


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Only the secondary flag is set.
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Interval_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim str As String = ""
      ' The box is prefilled only when there is exactly one persistent item.
      If PersistentDataCount = 1 Then str = Format(PersistentData(0))
      Dim Menu_Custom As New System.Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' Enter commits through the key-down handler, and each edit is validated by the text-changed
      ' handler.
      Dim TextBox As ToolStripTextBox = Menu_AppendGenericTextItem(Menu_Custom.DropDown, str, AddressOf Menu_SingleIntervalValueKeyDown, AddressOf Menu_SingleIntervalValueTextChanged, True, 200, True)
      Return Menu_Custom
    End Function
    Protected Sub Menu_SingleIntervalValueTextChanged(ByVal sender As GUI.GH_MenuTextBoxCollection, ByVal iText As String)
      ' Empty text is not flagged, since Enter on an empty box just clears the data.
      If iText.Length = 0 Then
        sender.TextBoxItem.ForeColor = System.Drawing.SystemColors.WindowText
        Exit Sub
      End If

      ' A scratch interval's proxy tests whether the text parses; the parsed value is not kept
      ' here.
      Dim proxy As IGH_GooProxy = (New GH_Interval(New Interval())).EmitProxy
      Dim success As Boolean = proxy.FromString(iText)

      If success Then
        sender.TextBoxItem.ForeColor = System.Drawing.SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = System.Drawing.Color.Red
        Exit Sub
      End If
    End Sub
    Protected Sub Menu_SingleIntervalValueKeyDown(ByVal sender As GUI.GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      If e.KeyCode = Keys.Enter Then
        e.Handled = True

        ' Clearing first means an empty or unparsable entry leaves no persistent value at all.
        ClearPersistentData()
        Dim strData As String = sender.Text
        If strData.Length > 0 Then
          Dim proxy As IGH_GooProxy = (New GH_Interval(New Interval())).EmitProxy

          If proxy.FromString(strData) Then
            ' A fresh GH_Interval is built from the parsed value instead of storing the scratch
            ' proxy owner.
            PersistentData.Append(New GH_Interval(DirectCast(proxy.ProxyOwner, GH_Interval).Value))
          End If
        End If

        ' Only Shift alone or Control alone closes the menu; otherwise it stays open for further
        ' edits.
        If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
        ' Recomputes with the new persistent data whether or not parsing succeeded.
        ExpireSolution(True)
      ElseIf e.KeyCode = Keys.Escape Then
        sender.CloseEntireMenuStructure()
      End If
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim TextBox As New GUI.GH_GenericDataMultiLineTextBox
      ' Configures the box for GH_Interval values and fills it with every persistent item,
      ' flattened across branches.
      TextBox.SetTargetType(New GH_Interval)
      TextBox.SetValues(PersistentData.FlattenData())
      TextBox.Width = 200
      TextBox.Height = 250
      Dim Menu_Custom As New System.Windows.Forms.ToolStripMenuItem("Set Multiple Intervals")
      Menu_AppendGenericCustomItem(Menu_Custom.DropDown, TextBox, AddressOf Menu_MultiIntegerValueKeyDown, True, -1, True)
      Return Menu_Custom
    End Function
    Protected Sub Menu_MultiIntegerValueKeyDown(ByVal sender As GUI.GH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      If e.KeyCode = Keys.Enter Then
        Dim TextBox As GUI.GH_GenericDataMultiLineTextBox = DirectCast(sender.Control, GUI.GH_GenericDataMultiLineTextBox)
        ' All persistent data is replaced by the values read back from the box.
        ClearPersistentData()
        PersistentData.AppendRange(TextBox.GetValues(Of GH_Interval))
        ' Same rule as the single-value box: Shift alone or Control alone closes the menu.
        If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then
          sender.CloseEntireMenuStructure()
        End If
        ExpireSolution(True)
      ElseIf e.KeyCode = Keys.Escape Then
        ' Escape closes the menu and leaves the data as it was.
        sender.CloseEntireMenuStructure()
      End If
    End Sub


  End Class

End Namespace
