' Defines a persistent parameter that holds time and date values. Values are entered through a
' context-menu text box rather than command-line prompts, which both return cancel. Parsing goes
' through the proxy emitted by a temporary time value. While the user types, the proxy's
' FromString decides whether the text is shown red. On Enter, a successful parse is read back from
' the proxy's owner into a new value, which replaces all persistent data before the solution is
' expired.
#Region " Usings "

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data

Imports Grasshopper.Kernel.Expressions

Imports RMA.Rhino

Imports GH_IO.Serialization

#End Region

Namespace Grasshopper.Kernel.Parameters

#Region " Time Parameter "

  Public Class Param_Time
    Inherits EH_PersistentParam(Of EH_Time)

#Region " Construction "

    ''' <summary>
    ''' Instance Descriptor
    ''' </summary>
    Public Sub New()
      MyBase.New(New EH_InstanceDescription("Time", "Time", "Represents a list of Time and Date values", "Params", "Primitive"), False)
    End Sub

    ''' <summary>
    ''' Implementation of Nearest Instance factory.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function InstantiateT() As EH_Time
      Return New EH_Time()
    End Function

#End Region

#Region " Prompts "

    ''' <summary>
    ''' Prompt the user for a single Time
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As EH_Time) As IRhinoCommand.result
      ' No command-line input exists for times; cancel leaves value as it was.
      Return IRhinoCommand.result.cancel
    End Function

    ''' <summary>
    ''' Prompt the user for a collection of Time
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByVal value As List(Of EH_Time)) As IRhinoCommand.result
      ' Same for lists: nothing is added to value.
      Return IRhinoCommand.result.cancel
    End Function

#End Region

#Region " Icon Usage and Display "

    ''' <summary>
    ''' Allows the Iconmaker to be constructred.
    ''' </summary>
    Public Overrides ReadOnly Property Icon_24x24() As Bitmap
      Get
        Return My.Resources.Default_24x24_TimeParameter
      End Get
    End Property

#End Region

#Region " Custom GUI "

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' If more than one entry is currently in PersistentData, this option
      ' is no longer available.
      Dim str As String = ""

      ' The box is pre-filled only when exactly one time is stored.
      If (Me.PersistentDataCount = 1) Then
        str = Me.Format(Me.PersistentData(0))
      End If

      ' Create sub control.

      Dim item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' A text-changed handler is attached so that invalid text turns red as it is typed.
      Dim box As ToolStripTextBox = Menu_AppendGenericTextItem(item.DropDown, str, AddressOf Menu_SingleTimeValueKeyDown, AddressOf Menu_SingleTimeValueTextChanged, True, 200, True)

      Return item
    End Function

    Protected Sub Menu_SingleTimeValueTextChanged(ByVal sender As GUI.EH_MenuTextBoxCollection, ByVal iText As String)
      ' Empty text is shown in the normal colour because Enter on empty text just clears the data.
      If iText.Length = 0 Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      ' Each change creates a fresh time and proxy, so earlier parse attempts leave no state
      ' behind.
      Dim _proxy As IEH_GooProxy = New EH_Time().EmitProxy

      Dim pCaptured As Boolean = _proxy.FromString(iText)
      If pCaptured Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      Else
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
        Return
      End If
    End Sub

    Protected Sub Menu_SingleTimeValueKeyDown(ByVal sender As GUI.EH_MenuTextBoxCollection, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True

          ' Cleared first, so text that fails to parse leaves no persistent data at all.
          Me.ClearPersistentData()

          ' Source text.

          Dim sText As String = sender.Text
          If sText.Length > 0 Then

            ' Parse input as Time

            Dim _proxy As IEH_GooProxy = New EH_Time().EmitProxy
            ' After a successful FromString, the parsed time is read from ProxyOwner and wrapped
            ' in a new EH_Time, which becomes the only persistent value.
            If _proxy.FromString(sText) Then
              Me.PersistentData.Add(New EH_Time(CType(_proxy.ProxyOwner, EH_Time).Value))
            End If
          End If

          ' Recompute.

          MyBase.ExpireSolution(True)

        ' Escape closes the menu without changing the data.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

#End Region

#Region " Custom Help Source "

    ''' <summary>
    ''' Help page built from a fixed title, description and one remark.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim _pFormatter As New EH_HtmlFormatter(Me)

      _pFormatter.Title = "Time parameter"
      _pFormatter.Description = "Represents a list of Time and Date values. Time parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      _pFormatter.ContactURI = "contact@developer.example"
      _pFormatter.AddRemark("Time parameters are currently not used in any Grasshopper components. They are included for future functionality.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      Return _pFormatter.HtmlFormat()
    End Function

#End Region

#Region " Identity "

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Fixed identifier shared by all instances of this parameter.
        Dim _me As New Guid("{81DFFF08-0C83-4f1b-A358-14791D642D9E}")

        Return _me
      End Get
    End Property

#End Region

  End Class

#End Region

End Namespace
