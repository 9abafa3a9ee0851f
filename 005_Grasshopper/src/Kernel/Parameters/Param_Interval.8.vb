' Defines the Domain parameter, which stores one-dimensional numeric intervals as GH_Interval
' values and lets the user set them by typing numbers at the Rhino command line or into a menu
' text box. Command-line input flows from Prompt_Plural to Prompt_Singular to Prompt_Number, and
' the shared m_acceptNothing flag lets an empty Enter end a list. The menu path parses text
' through a GH_Interval proxy and recolours the box while the user types. On Enter it replaces the
' persistent data with the parsed value and then expires the solution.
Option Strict On

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters.Hints
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input.Custom
Imports System.Drawing

Namespace Grasshopper.Kernel.Parameters
    Public Class Param_Interval
        Inherits GH_PersistentParam(Of GH_Interval)

        ''' <summary>
        ''' True only while Prompt_Plural is calling Prompt_Singular. It makes Prompt_Number accept
        ''' an empty Enter even when there is no default, which is how the user ends a list of
        ''' domains.
        ''' </summary>
        Private m_acceptNothing As Boolean

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Domain", "Domain", "Contains a collection of numeric domains", "Params", "Primitive"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Interval
            Return New GH_Interval()
        End Function
        ''' <summary>
        ''' Only a Rhino Interval is wrapped directly; any other object gives Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Interval
            If TypeOf data Is Interval Then
                Return New GH_Interval(CType(data, Interval))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' A NaN default means there is no default, so pressing Enter is not allowed unless a list
        ''' is being collected, in which case Enter returns accept and writes NaN. With a valid
        ''' default, Enter returns accept (not success) and writes the default into value. Any other
        ''' result, such as Escape, is treated as cancel.
        ''' </summary>
        Protected Function Prompt_Number(ByVal prompt As String, ByRef value As Double, Optional ByVal [default] As Double = Double.NaN) As GH_GetterResult
            Dim gn As New GetNumber()
            gn.SetCommandPrompt(prompt)
            ' RhinoMath.IsValidDouble rejects NaN, so a default is offered only when the caller
            ' passed a real number.
            If RhinoMath.IsValidDouble([default]) Then
                gn.AcceptNothing(True)
                gn.SetDefaultNumber([default])
            End If
            If m_acceptNothing Then gn.AcceptNothing(True)

            ' Only a typed number counts as success. On cancel, value is left untouched, so
            ' callers keep their previous number.
            Select Case gn.Get()
                Case Rhino.Input.GetResult.Nothing
                    value = [default]
                    Return GH_GetterResult.accept
                Case Rhino.Input.GetResult.Number
                    value = gn.Number()
                    Return GH_GetterResult.success
                Case Else
                    Return GH_GetterResult.cancel
            End Select
        End Function

        ''' <summary>
        ''' Asks for the start and then the end of a domain, using the current interval's ends as
        ''' defaults. Example: with an existing domain of 2 to 5, typing 3 and then pressing Enter
        ''' yields 3 to 5. No ordering check is made, so a start of 5 and an end of 1 give a
        ''' descending domain.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult
            Dim a As Double
            Dim b As Double

            If value IsNot Nothing Then
                a = value.Value.T0
                b = value.Value.T1
            Else
                a = Double.NaN
                b = Double.NaN
            End If

            Select Case Prompt_Number("Start of numeric domain", a, a)
                Case GH_GetterResult.success
                    ' When there is no earlier end value, the end defaults to one past the start.
                    ' For example, a start of 4 offers 5, so pressing Enter at the second prompt
                    ' yields a domain of length one.
                    If Double.IsNaN(b) Then b = a + 1

                    Select Case Prompt_Number("End of numeric domain", b, b)
                        ' Enter at the end prompt is treated like a typed number and uses the
                        ' default end.
                        Case GH_GetterResult.accept, GH_GetterResult.success : value = New GH_Interval(New Interval(a, b))
                            Return GH_GetterResult.success
                        Case Else
                            Return GH_GetterResult.cancel
                    End Select
                ' Enter at the start prompt returns accept without building a domain and leaves
                ' value as it was; Prompt_Plural relies on this to end the list.
                Case GH_GetterResult.accept : Return GH_GetterResult.accept
                Case Else : Return GH_GetterResult.cancel
            End Select
        End Function
        ''' <summary>
        ''' Repeats Prompt_Singular until the user presses Enter at a start prompt or cancels.
        ''' Collected domains are appended to the list passed in rather than assigned to it, and
        ''' nothing is added when the loop is cancelled.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult
            Dim vals As New List(Of GH_Interval)()
            Dim val As GH_Interval

            While True
                ' Resetting val clears the defaults, so no start prompt has a default and Enter
                ' there means done.
                val = Nothing
                ' The flag is raised only around this call, so single-value prompting elsewhere
                ' still refuses an empty Enter when there is no default.
                m_acceptNothing = True
                Dim res As GH_GetterResult = Prompt_Singular(val)
                m_acceptNothing = False
                Select Case res
                    Case GH_GetterResult.success : vals.Add(val)
                    Case GH_GetterResult.accept
                        ' Ending before any domain was entered counts as cancel, so an empty list
                        ' is never reported as success.
                        If vals.Count = 0 Then Return GH_GetterResult.cancel
                        value.AddRange(vals)
                        Return GH_GetterResult.success
                    Case GH_GetterResult.cancel
                        Return GH_GetterResult.cancel
                End Select
            End While
        End Function

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.dropdown Or GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Interval_24x24()
            End Get
        End Property

        ''' <summary>
        ''' PreferredCast in this class only wraps Rhino Interval values; the other conversions
        ''' listed in the remarks are not done by it.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GH_HtmlFormatter(Me)

            html.Title = "Domain parameter"
            html.Description = "Represents a collection of one-dimensional Domains. Domains are typically used to represent curve fragments and continuous numeric ranges. <BR> <BR> " & _
                                "A domain consists of two numbers that indicate the limits of the domain, everything in between these number is part of the domain."

            html.ContactURI = "contact@developer.example"

            html.AddRemark("Domains can instantiate themselves from numeric data. If the input (v) is a floating point or integer number, a new domain from zero to (v) will be created, even if (v) is zero or negative. Note that this can result in descending (backwards) domains.")
            html.AddRemark("Domains can instantiate themselves from all curve types. In these cases the curve domain is duplicated.")
            html.AddRemark("Domains can instantiate themselves from 2D Domains. In these cases the U component of the 2D Domain is duplicated.")
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion")

            Return html.HtmlFormat()
        End Function

        ''' <summary>
        ''' Builds the "Set" item with an editable text box. The box is pre-filled only when exactly
        ''' one persistent value exists; with zero values or several it starts empty.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
            Dim text As String = ""
            If (PersistentDataCount = 1) Then
                Dim itm As GH_Interval = PersistentData.FirstItem(False)
                If (itm IsNot Nothing) Then
                    text = itm.ToString()
                End If
            End If
            GH_DocumentObject.Menu_AppendTextItem(item.DropDown, text, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_SingleIntervalValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Menu_SingleIntervalValueTextChanged), True, 200, True)
            Return item
        End Function
        ''' <summary>
        ''' Turns the text red while it cannot be parsed as a domain. Empty text stays the normal
        ''' colour, because Enter on empty text simply clears the data.
        ''' </summary>
        Protected Sub Menu_SingleIntervalValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
            If (text.Length = 0) Then
                sender.TextBoxItem.ForeColor = SystemColors.WindowText
            Else
                ' The proxy of a throwaway interval is used only to test parsing; nothing is
                ' stored.
                Dim proxy As IGH_GooProxy = New GH_Interval(New Interval()).EmitProxy()
                If proxy.FromString(text) Then
                    sender.TextBoxItem.ForeColor = SystemColors.WindowText
                Else
                    sender.TextBoxItem.ForeColor = Color.Red
                End If
            End If
        End Sub
        ''' <summary>
        ''' Enter commits the text and Escape closes the menu without changes; other keys are
        ''' ignored here.
        ''' </summary>
        Protected Sub Menu_SingleIntervalValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
            Select Case e.KeyCode

                Case Keys.Return
                    e.Handled = True
                    ' Clearing first means that empty or unparseable text leaves the parameter
                    ' with no persistent data rather than keeping the old value.
                    PersistentData.Clear()

                    Dim text As String = sender.Text
                    If text.Length > 0 Then
                        Dim proxy As IGH_GooProxy = New GH_Interval(New Interval()).EmitProxy()
                        If proxy.FromString(text) Then
                            ' The parsed value is copied into a new GH_Interval instead of storing
                            ' the proxy's own instance.
                            PersistentData.Append(New GH_Interval(CType(proxy.ProxyOwner, GH_Interval).Value))
                        End If
                    End If

                    ' Listeners are told about the new persistent data before the solution is
                    ' expired and recomputed.
                    OnObjectChanged(GH_ObjectEventType.PersistentData)
                    ' The comparison is exact, so only Shift alone or Control alone closes the
                    ' whole menu. Plain Enter, or both modifiers together, keeps the menu open for
                    ' further edits.
                    If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then
                        sender.CloseEntireMenuStructure()
                    End If
                    Me.ExpireSolution(True)
                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub

        ''' <summary>
        ''' Several domains are edited through the base multiline text editor rather than a custom
        ''' item.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Menu_CreateMultilineTextEditItem()
        End Function

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' This fixed value identifies the parameter type, so it must stay constant.
                Return New Guid("{15B7AFE5-D0D0-43e1-B894-34FCFE3BE384}")
            End Get
        End Property
    End Class
End Namespace
