' Stores numeric domains, each an interval from T0 to T1. It casts Rhino Interval values directly
' and lets the user set values either through command-line number prompts or through a typed text
' field. Prompt_Plural calls Prompt_Singular repeatedly, and Prompt_Singular calls Prompt_Number
' once for the start and once for the end. The text field parses input through a GH_Interval proxy
' both when validating while typing and when committing with Enter. Committing replaces all
' persistent data and then expires the solution.
Imports System.Linq
Imports System.Windows.Forms
Imports System.Drawing
Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Component parameter is both a IGH_Param object and a templated type.
  ''' </summary>
  Public Class Param_Interval
    Inherits GH_PersistentParam(Of GH_Interval)

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain", "Domain", "Contains a collection of numeric domains", "Params", "Primitive"))
    End Sub

#End Region

#Region "Basic Implementation"

    Protected Overrides Function InstantiateT() As GH_Interval
      Return New GH_Interval()
    End Function

    ''' <summary>
    ''' Only a boxed Interval is wrapped directly; anything else returns Nothing and is left to
    ''' other conversions.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Interval
      If TypeOf data Is Interval Then
        Return New GH_Interval(DirectCast(data, Interval))
      End If
      Return Nothing
    End Function

#End Region

#Region "Prompt User Input"

    ''' <summary>
    ''' A default is offered only when it is a valid number. Pressing Enter with no input returns
    ''' accept and sets value to the default (NaN when none is offered).
    ''' </summary>
    Protected Function Prompt_Number(ByVal prompt As String, ByRef value As Double, Optional ByVal [default] As Double = Double.NaN) As GH_GetterResult

      Dim gn As New GetNumber
      gn.SetCommandPrompt(prompt)
      ' Accepting empty input is what lets a bare Enter come back as GetResult.Nothing, which this
      ' method reports as accept.
      gn.AcceptNothing(True)

      If Rhino.RhinoMath.IsValidDouble([default]) Then
        gn.SetDefaultNumber([default])
      End If

      ' A typed number gives success. An empty Enter gives accept with the default, and every
      ' other result, such as Escape, gives cancel.
      Select Case gn.Get()
        Case Rhino.Input.GetResult.Number
          value = gn.Number()
          Return GH_GetterResult.success
        Case Rhino.Input.GetResult.Nothing
          value = [default]
          Return GH_GetterResult.accept
        Case Else
          Return GH_GetterResult.cancel
      End Select

    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult

      'Get start value
      Dim t0, t1 As Double
      ' The existing interval's limits become the prompt defaults. With no existing value both are
      ' NaN, so Prompt_Number offers no default.
      If value IsNot Nothing Then
        t0 = value.Value.T0
        t1 = value.Value.T1
      Else
        t0 = Double.NaN
        t1 = Double.NaN
      End If

      ' An empty Enter at the start prompt returns accept and leaves value unchanged.
      ' Prompt_Plural reads this as the signal to stop collecting.
      Select Case Prompt_Number("Start of numeric domain", t0, t0)
        Case GH_GetterResult.success
          ' Succes. Do nothing at this point.
        Case GH_GetterResult.accept
          Return GH_GetterResult.accept
        Case Else
          Return GH_GetterResult.cancel
      End Select

      'Get end value
      If Double.IsNaN(t1) Then t1 = t0 + 1

      ' Here accept is treated like success, because the default end has already been placed in
      ' t1.
      Select Case Prompt_Number("End of numeric domain", t1, t1)
        Case GH_GetterResult.success
          ' Success. Do nothing at this point.
        Case GH_GetterResult.accept
          ' Success. Do nothing at this point.
        Case Else
          Return GH_GetterResult.cancel
      End Select

      ' The start and end are used in the order entered, so a start larger than the end gives a
      ' descending domain.
      value = New GH_Interval(New Interval(t0, t1))
      Return GH_GetterResult.success

    End Function

    ''' <summary>
    ''' Each successful prompt adds one interval. An empty accept at a start prompt ends the list,
    ''' and a cancel anywhere discards everything. The gathered intervals replace the incoming list.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult
      Dim baseline As New List(Of GH_Interval)

      While True

        ' Each round starts from Nothing, so no start default is offered and an empty Enter at the
        ' start ends the loop.
        Dim [single] As GH_Interval = Nothing
        Select Case Prompt_Singular([single])
          Case GH_GetterResult.success
            baseline.Add([single])
          Case GH_GetterResult.accept
            Exit While
          Case GH_GetterResult.cancel
            Return GH_GetterResult.cancel
        End Select

      End While

      ' Ending the loop before any interval is collected counts as cancel, so value is never
      ' replaced by an empty list.
      If baseline.Count = 0 Then Return GH_GetterResult.cancel

      value = baseline
      Return GH_GetterResult.success
    End Function

#End Region

#Region "UI methods"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The flags are combined with Or, so the parameter carries both the secondary and the
        ' dropdown exposure.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Interval_24x24
      End Get
    End Property

#End Region

#Region "Inherited from GH_Documentation"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim h As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      h.Title = "Domain parameter"
      h.Description = "Represents a collection of one-dimensional Domains. Domains are typically used to represent curve fragments and continuous numeric ranges. <BR> <BR> A domain consists of two numbers that indicate the limits of the domain, everything in between these number is part of the domain."
      h.ContactURI = "contact@params.example"
      h.AddRemark("Domains can instantiate themselves from numeric data. If the input (v) is a floating point or integer number, a new domain from zero to (v) will be created, even if (v) is zero or negative. Note that this can result in descending (backwards) domains.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      h.AddRemark("Domains can instantiate themselves from all curve types. In these cases the curve domain is duplicated.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      h.AddRemark("Domains can instantiate themselves from 2D Domains. In these cases the U component of the 2D Domain is duplicated.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      h.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return h.HtmlFormat()
    End Function

#End Region


    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim strValue As String = ""

      ' The text box is prefilled only when there is exactly one persistent interval.
      If (Me.PersistentDataCount = 1) Then
        Dim first As GH_Interval = Me.PersistentData.FirstItem(False)
        If (first IsNot Nothing) Then
          strValue = first.ToString
        End If
      End If

      Dim menu_item = New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      GH_DocumentObject.Menu_AppendTextItem(menu_item.DropDown, strValue, AddressOf Menu_SingleIntervalValueKeyDown, AddressOf Menu_SingleIntervalValueTextChanged, True, 200, True)
      Return menu_item
    End Function

    ''' <summary>
    ''' Validates by parsing into a throwaway proxy. Nothing is stored, and only the text colour
    ''' changes.
    ''' </summary>
    Protected Sub Menu_SingleIntervalValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Validate textual user input of a specific text field.
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim proxy = (New GH_Interval(New Interval)).EmitProxy()
        If proxy.FromString(text) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub

    Protected Sub Menu_SingleIntervalValueKeyDown(sender As GH_MenuTextBox, e As System.Windows.Forms.KeyEventArgs)

      Select Case e.KeyCode

        ' The persistent data is cleared before parsing. Empty or unparseable text therefore
        ' leaves the parameter with no value rather than its old one.
        Case Keys.Enter

          e.Handled = True
          Me.PersistentData.Clear()

          Dim txt = sender.Text
          If txt.Length > 0 Then

            Dim proxy = (New GH_Interval(New Interval)).EmitProxy()
            If proxy.FromString(txt) Then
              ' FromString writes the parsed interval into the proxy's owner, so the result is
              ' read back from ProxyOwner and wrapped in a new GH_Interval.
              Me.PersistentData.Append(New GH_Interval(DirectCast(proxy.ProxyOwner, GH_Interval).Value))
            End If

          End If
          'Commit user input values to the data tree.
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)

          ' Shift or Control held with Enter closes the whole menu; a plain Enter leaves it open.
          If ((Control.ModifierKeys = Keys.Shift) _
                        OrElse (Control.ModifierKeys = Keys.Control)) Then
            sender.CloseEntireMenuStructure()
          End If
          Me.ExpireSolution(True)

        Case Keys.Escape
          ' Close the entire menu structure.
          sender.CloseEntireMenuStructure()

      End Select
    End Sub


    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CreateMultilineTextEditItem()
    End Function

#Region "Serialization"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{15B7AFE5-D0D0-43e1-B894-34FCFE3BE384}")
      End Get
    End Property

#End Region

  End Class
End Namespace
