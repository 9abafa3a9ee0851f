' Defines a persistent parameter that holds text strings. Values reach its persistent data in two
' ways. The Rhino command-line prompts read either one string or a sequence ended by Enter. A text
' box in the parameter's context menu replaces all persistent data with the typed text when Enter
' is pressed, then expires the solution so that downstream objects recompute. The class also
' supplies the icon, the HTML help page and the fixed component identifier that the framework uses
' to present and recognise it.
#Region " Usings "

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports RMA.Rhino
Imports GH_IO.Serialization

#End Region

Namespace Grasshopper.Kernel.Parameters

#Region " String Parameter "

  Public Class Param_String
    Inherits EH_PersistentParam(Of EH_String)

#Region " Construction "

    ''' <summary>
    ''' Instance Descriptor
    ''' </summary>
    Public Sub New()
      MyBase.New(New EH_InstanceDescription("String", "Str", "Represents a list of text Strings", "Params", "Primitive"), False)
    End Sub

    ''' <summary>
    ''' Implementation of Nearest Instance factory.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function InstantiateT() As EH_String
      ' Supplies a blank string instance whenever the base class needs a fresh value of this type.
      Return New EH_String()
    End Function

#End Region

#Region " Prompts "

    ''' <summary>
    ''' Prompts the user for a single String value.
    ''' </summary>
    ''' <param name="value">Single value to fill.</param>
    ''' <returns>Command outcome.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As EH_String) As IRhinoCommand.result
      Dim gs As New MRhinoGetString
      gs.SetCommandPrompt("New String value")

      ' Perform get.
      Dim rc As IRhinoGet.result = gs.GetString()
      ' Only a typed string counts as success; any other outcome of the get returns cancel and
      ' leaves value untouched.
      If (rc = IRhinoGet.result.string) Then
        ' value is ByRef, so the caller may pass Nothing; in that case a new instance is created
        ' and handed back, otherwise the existing instance is updated in place.
        If value Is Nothing Then
          value = New EH_String(gs.String())
        Else
          value.Value = gs.String()
        End If

        Return IRhinoCommand.result.success
      End If
      Return IRhinoCommand.result.cancel
    End Function

    ''' <summary>
    ''' Prompts the user for many String values.
    ''' </summary>
    ''' <param name="value">List of values to populate.</param>
    ''' <returns>Command outcome.</returns>
    Protected Overrides Function Prompt_Plural(ByVal value As List(Of EH_String)) As IRhinoCommand.result
      Dim gs As New MRhinoGetString()

      ' Lets Enter on an empty line come back as a nothing result, which is how the user ends the
      ' list.
      gs.AcceptNothing(True)

      ' Set up counter.
      Dim i As Integer = 0

      Do
        i += 1

        ' The counter only chooses the prompt text; on the third pass, for example, the prompt
        ' reads "Specify String value #3 or press Enter to accept".
        If (i = 1) Then
          gs.SetCommandPrompt("Specify first String value")
        Else
          gs.SetCommandPrompt(String.Format("Specify String value #{0} or press Enter to accept", i))
        End If

        Dim rc As IRhinoGet.result = gs.GetString()

        ' Each accepted string is appended and the loop asks again; this is the only place the
        ' list grows.
        If (rc = IRhinoGet.result.string) Then
          value.Add(New EH_String(gs.String()))
          Continue Do
        ElseIf rc = IRhinoGet.result.nothing Then
          ' Enter before any value was typed cancels, so a success result means at least one
          ' string was added.
          If (i = 1) Then
            Return IRhinoCommand.result.cancel
          End If

          Return IRhinoCommand.result.success
        End If

        ' Any other result, such as Escape, cancels even when strings were already appended; those
        ' entries remain in value.
        Return IRhinoCommand.result.cancel
      Loop

    End Function

#End Region

#Region " Icon Usage and Display "

    ''' <summary>
    ''' Allows the IconMaker to be constructed
    ''' </summary>
    Public Overrides ReadOnly Property Icon_24x24() As Bitmap
      Get
        Return My.Resources.Default_24x24_StringParameter
      End Get
    End Property

#End Region

#Region " Custom GUI "

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' If more than one entry is currently in PersistentData, this option
      ' is no longer available.
      Dim str As String = ""

      ' The current value is pre-filled only when exactly one persistent item exists; with zero or
      ' several items the box starts empty.
      If (Me.PersistentDataCount = 1) Then
        str = Me.Format(Me.PersistentData(0))
      End If

      ' Guards against Format returning Nothing so the text box is always seeded with a real
      ' string.
      If (str Is Nothing) Then
        str = ""
      End If

      ' Create sub control.

      Dim item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Enter and Escape go to Menu_SingleStringValueKeyDown; no text-changed handler is passed,
      ' so there is no live validation of the typed text.
      Dim box As ToolStripTextBox = Menu_AppendGenericTextItem(item.DropDown, str, AddressOf Menu_SingleStringValueKeyDown, Nothing, True, 200, True)

      Return item
    End Function

    Protected Sub Menu_SingleStringValueKeyDown(ByVal sender As GUI.EH_MenuTextBoxCollection, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True

          ' Enter replaces rather than appends: persistent data is cleared first, so confirming an
          ' empty box leaves the parameter with no persistent values.
          Me.ClearPersistentData()

          ' Source text.
          Dim s As String = sender.Text
          ' Empty text adds nothing, but the solution is still expired below so that the cleared
          ' state propagates.
          If (s.Length > 0) Then
            Me.PersistentData.Add(New EH_String(s))
          End If

          ' Recompute.
          MyBase.ExpireSolution(True)

        ' Escape closes the whole menu without touching persistent data.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

#End Region

#Region " Custom Help Source "

    ''' <summary>
    ''' Builds the help page from a fixed title, description and two remarks, then returns the
    ''' formatter's HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim _pFormatter As New EH_HtmlFormatter(Me)

      _pFormatter.Title = "String parameter"
      _pFormatter.Description = "Represents a list of Strings. String parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      _pFormatter.ContactURI = "contact@developer.example"
      _pFormatter.AddRemark("Although expressions are capable of creating String data, the String parameter does not have in-build expression evaluators. If you want to compose Strings using expressions, you'll have to use the Expression Components (F(x), F(x,y), F(x,y,z) etc.)", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      _pFormatter.AddRemark("All Data (except null data) can be converted to Strings. Note that the conversion algorithms are typically provided by the individual class definitions (both Grasshopper, Rhino, OpenNurbs and DotNET classes) and may therefore behave in a useless fashion. If you need to specifically compose Strings, you should consider using Expression Components.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      Return _pFormatter.HtmlFormat()
    End Function

#End Region

#Region " Identity "

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' A new Guid object is built on each call, but its value is constant, so every instance
        ' reports the same identity.
        Dim _me As New Guid("{3EDE854E-C753-40eb-84CB-B48008F14FD4}")

        Return _me
      End Get
    End Property

#End Region

  End Class

#End Region

End Namespace
