' Defines two persistent parameters: one for numeric domains stored as GH_Interval, and a hidden
' one for latitude-longitude coordinates. The domain parameter wraps boxed Interval values as goo
' and prompts in Rhino for start and end numbers through Prompt_Number. Its menu can also set a
' single domain from typed text, which is parsed through a goo proxy. Prompt_Plural repeats the
' single prompt until the user accepts or cancels. The location parameter offers no prompts, and
' its multiple values are edited through the multiline text item.
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Input.Custom

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo.Actions

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Interval stores an interval as a range from min to max values.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{D1A28E95-CF96-4936-BF34-8BF142D731BF}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{825EA536-AEBB-41e9-AF32-8BAEB2ECB590}")>
  Public Class Param_Interval : Inherits GH_PersistentParam(Of GH_Interval)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the Interval parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain", "Domain", "Contains a collection of numeric domains", "Params", "Primitive"))
    End Sub
#End Region

#Region "My Properties"

    ''' <summary>
    ''' Gets the exposure of the Interval parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The flags combine, placing the parameter in the secondary group and in a dropdown.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Interval_24x24
      End Get
    End Property

#End Region

#Region "IO"
    ''' <summary>
    ''' Instantiations are handled on the fly. This virtual method may disappear in the future.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Interval
      Return New GH_Interval()
    End Function

    ''' <summary>
    ''' Converts any (unwrapped) object to a valid Grasshopper native type.
    ''' Basic value types such as String, Integer, Single, Double and Boolean
    ''' are automatically converted. This methods try to convert custom or
    ''' unknown data to Grasshopper Goo.
    ''' </summary>
    ''' <param name="data">Object to try and convert into Grasshopper Goo.</param>
    ''' <returns>A cast to try and turn data into a Grasshopper Goo object.</returns>
    Protected Overrides Function PreferredCast(data As Object) As GH_Interval
      ' Only a boxed Rhino Interval is wrapped here; any other input returns Nothing.
      If TypeOf data Is Interval Then
        Return New GH_Interval(DirectCast(data, Interval))
      End If

      Return Nothing
    End Function

  #End Region

#Region "User Interface"

    Protected Overloads Function Prompt_Number(prompt As String, ByRef value As Double, Optional [default] As Double = Double.NaN) As GH_GetterResult
      Dim gn As New GetNumber
      gn.SetCommandPrompt(prompt)
      ' A default is offered only when it is a valid number; NaN, passed when no previous value
      ' exists, leaves empty input disabled.
      If RhinoMath.IsValidDouble([default]) Then
        gn.AcceptNothing(True)
        gn.SetDefaultNumber([default])
      End If
      Dim result As Rhino.Input.GetResult = gn.Get()

      ' An empty entry returns the default and reports accept rather than success, and
      ' Prompt_Singular treats these two results differently.
      If result = Rhino.Input.GetResult.Nothing Then
        value = [default]
        Return GH_GetterResult.accept
      End If
      If result = Rhino.Input.GetResult.Number Then
        value = gn.Number()
        Return GH_GetterResult.success
      End If
      ' Any other result reports cancel, leaving value as it was passed in.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user for a single interval value.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult
      Dim a, b As Double
      ' The existing bounds become the defaults; with no existing value both start as NaN, so no
      ' default is offered.
      If value IsNot Nothing Then
        a = value.Value.T0
        b = value.Value.T1
      Else
        a = Double.NaN
        b = Double.NaN
      End If

      Select Case Prompt_Number("Start of numeric domain", a, a)
        ' Accepting the start default ends at once with accept, which leaves value unchanged and
        ' skips the end prompt.
        Case GH_GetterResult.accept : Return GH_GetterResult.accept
        Case GH_GetterResult.success
          ' Without a previous end, the default end is one more than the new start; for example, a
          ' start of 3 offers 4.
          If Double.IsNaN(b) Then
            b = a + 1
          End If
          Select Case Prompt_Number("End of numeric domain", b, b)
            ' Either a typed or a defaulted end builds the domain; no ordering is enforced, so an
            ' end below the start gives a descending domain.
            Case GH_GetterResult.accept, GH_GetterResult.success
              value = New GH_Interval(New Interval(a, b))
              Return GH_GetterResult.success
            Case Else : Return GH_GetterResult.cancel
          End Select
      End Select

      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user for a collection of interval values.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult
      Dim rc As New List(Of GH_Interval)()
      Do
        Dim tmp As GH_Interval = Nothing
        ' tmp is reset each round, so every interval is prompted without defaults; accept ends the
        ' collecting, and cancel discards everything gathered so far.
        Select Case Me.Prompt_Singular(tmp)
          Case GH_GetterResult.accept : Exit Do
          Case GH_GetterResult.cancel : Return GH_GetterResult.cancel
          Case GH_GetterResult.success
            rc.Add(tmp)
        End Select
      Loop

      ' Ending before any interval was added counts as cancel.
      If rc.Count = 0 Then Return GH_GetterResult.cancel

      ' The new intervals replace the caller's list.
      value = rc
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim text As String = ""
      ' The text box is prefilled only when exactly one persistent domain exists.
      If Me.PersistentDataCount = 1 Then
        Dim pValue = Me.PersistentData.FirstItem(False)
        If pValue IsNot Nothing Then text = pValue.ToString()
      End If
      Dim item0 As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      Menu_AppendTextItem(item0.DropDown, text, AddressOf Menu_SingleIntervalValueKeyDown, AddressOf Menu_SingleIntervalValueTextChanged, True, 200, True)
      Return item0
    End Function
    Protected Sub Menu_SingleIntervalValueTextChanged(sender As GH_MenuTextBox, text As String)
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      ' Validation parses into a throwaway interval proxy; only the colour changes and nothing is
      ' stored.
      Dim p As IGH_GooProxy = New GH_Interval(New Interval()).EmitProxy()
      If p.FromString(text) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub
    Protected Sub Menu_SingleIntervalValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True
          ' Data is cleared first, so empty or unparsable text leaves the parameter without
          ' persistent data.
          Me.PersistentData.Clear()
          Dim txt As String = sender.Text
          If txt.Length > 0 Then
            Dim proxy As IGH_GooProxy = New GH_Interval(New Interval()).EmitProxy()
            If proxy.FromString(txt) Then
              ' The parsed value is read back from the proxy's owner and copied into a fresh
              ' GH_Interval.
              Me.PersistentData.Append(New GH_Interval(DirectCast(proxy.ProxyOwner, GH_Interval).Value))
            End If
          End If
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' Only Shift alone or Control alone closes the whole menu after committing; Escape
          ' closes it without changes.
          If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function


#End Region

#Region "HTML Help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Domain parameter",
        .Description = "Represents a collection of one-dimensional Domains. Domains are typically used to represent curve fragments and continuous numeric ranges. <BR> <BR> A domain consists of two numbers that indicate the limits of the domain, everything in between these number is part of the domain.",
        .ContactURI = "https://forum.example/"
      }
      html.AddRemark("Domains can instantiate themselves from numeric data. If the input (v) is a floating point or integer number, a new domain from zero to (v) will be created, even if (v) is zero or negative. Note that this can result in descending (backwards) domains.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Domains can instantiate themselves from all curve types. In these cases the curve domain is duplicated.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Domains can instantiate themselves from 2D Domains. In these cases the U component of the 2D Domain is duplicated.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{15B7AFE5-D0D0-43e1-B894-34FCFE3BE384}")
      End Get
    End Property
  End Class

    ''' <summary>
    ''' Holds latitude-longitude coordinates as GH_LonLatCoordinate; it is hidden, reports the type
    ''' name "Location", and both of its prompts always report cancel.
    ''' </summary>
    Public Class Param_LatLonLocation : Inherits GH_PersistentParam(Of GH_LonLatCoordinate)

#Region "Constructors"
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Location", "Loc", "Contains a collection of latitude-longitude coordinates", "Params", "Geometry"))
        End Sub
#End Region

#Region "My Properties"

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{87391AF3-35FE-4A40-B001-2BD4547CCD45}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Location_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property TypeName As String
            Get
                Return "Location"
            End Get
        End Property

#End Region

#Region "IO"
        Protected Overrides Function InstantiateT() As GH_LonLatCoordinate
            Return New GH_LonLatCoordinate()
        End Function

#End Region

#Region "User Interface"

        Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_LonLatCoordinate)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_LonLatCoordinate) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Multiple coordinates are entered through the shared multiline text editor.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Menu_CreateMultilineTextEditItem()
        End Function

#End Region

    End Class

End Namespace
