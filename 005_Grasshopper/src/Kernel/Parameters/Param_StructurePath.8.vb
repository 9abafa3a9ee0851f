' Defines a persistent parameter that holds data tree branch paths. Command-line prompts are not
' supported: both prompt overrides return cancel and the menu entry for prompting more values is
' suppressed, which leaves the context-menu text box as the way to enter a value. While the user
' types, the box turns red whenever the text cannot be parsed into a path. On Enter the text is
' parsed again and, if it is valid, becomes the only persistent value before the solution is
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

#Region " Data Path Stream Parameter "

  Public Class Param_StructurePath
    Inherits EH_PersistentParam(Of EH_StructurePath)

#Region " Construction "

    ''' <summary>
    ''' Instance Descriptor
    ''' </summary>
    Public Sub New()
      MyBase.New(New EH_InstanceDescription("Data Path", "Path", "Represents a list of Data Structure Paths", "Params", "Primitive"), False)
      m_sExpression = Nothing
    End Sub

    ''' <summary>
    ''' Instantiates a new instance of this param
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function InstantiateT() As EH_StructurePath
      Return New EH_StructurePath
    End Function

#End Region

#Region " Prompts "

    ''' <summary>
    ''' Prompt the user for a single path
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As EH_StructurePath) As IRhinoCommand.result
      ' Interactive entry of a single path is not offered; returning cancel leaves value
      ' unchanged.
      Return IRhinoCommand.result.cancel
    End Function

    ''' <summary>
    ''' Prompt the user for a collection of paths
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByVal values As List(Of EH_StructurePath)) As IRhinoCommand.result
      ' Likewise no list entry through the command line; values is left as passed in.
      Return IRhinoCommand.result.cancel
    End Function

#End Region

#Region " Icon Usage and Display "

    ''' <summary>
    ''' Allows the IconMaker to be constructed
    ''' </summary>
    Public Overrides ReadOnly Property Icon_24x24() As Bitmap
      Get
        Return My.Resources.Default_24x24_DataPathParameter
      End Get
    End Property

#End Region

#Region " Custom GUI "

    ''' <summary>
    ''' Left empty so that no menu item for prompting additional values is added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal iMenu As ToolStripDropDown)
      ' Overwritten to do nothing in Param_Path.
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' If you have more than one item in PesistentData, you should think
      ' about handling this at a higher level.

      Dim str As String = ""
      ' Pre-fills the box only when exactly one path is stored; otherwise it starts empty.
      If (Me.PersistentDataCount = 1) Then
        str = Me.Format(Me.PersistentData(0))
      End If

      ' Create sub control.

      Dim item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Unlike the string parameter, a text-changed handler is attached here to give live feedback
      ' on whether the text parses.
      Dim box As ToolStripTextBox = Menu_AppendGenericTextItem(item.DropDown, str, AddressOf Menu_SinglePathValueKeyDown, AddressOf Menu_SinglePathValueTextChanged, True, 200, True)

      Return item
    End Function

    Protected Sub Menu_SinglePathValueTextChanged(ByVal sender As GUI.EH_MenuTextBoxCollection, ByVal iText As String)
      ' An empty box keeps the normal colour, since pressing Enter on empty text simply clears the
      ' data.
      If iText.Length = 0 Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If
      ' A throwaway path is parsed only to test validity; the parsed result is discarded.
      Dim pPath As EH_StructurePath = New EH_StructurePath()
      Dim pCaptured As Boolean = pPath.CastFrom(iText)
      If pCaptured Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      Else
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
        Return
      End If
    End Sub

    Protected Sub Menu_SinglePathValueKeyDown(ByVal sender As GUI.EH_MenuTextBoxCollection, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True

          ' Data is cleared before parsing, so text that fails to parse still leaves the parameter
          ' with no persistent data.
          Me.ClearPersistentData()

          ' Source text.

          Dim sText As String = sender.Text
          If sText.Length > 0 Then

            ' Parse input as Structure Path

            Dim pStructurePath As EH_StructurePath = New EH_StructurePath
            ' Only when CastFrom reports success is the parsed path stored, as the single
            ' persistent value.
            If pStructurePath.CastFrom(sText) Then
              Me.PersistentData.Add(pStructurePath)
            End If

          End If

          ' Recompute.

          MyBase.ExpireSolution(True)

        ' Escape closes the whole menu and keeps the current persistent data.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

#End Region

#Region " Custom Help Source "

    ''' <summary>
    ''' Composes the help page; the description string embeds HTML line breaks that the formatter
    ''' renders.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim _pFormatter As New EH_HtmlFormatter(Me)

      _pFormatter.Title = "Path parameter"
      _pFormatter.Description = "Represents a list of Data Tree branch paths. " & _
                           "Grasshopper stores data in hierarchical lists not dissimilar to a branching tree structure. " & _
                           "Every branch in the data tree is defined by a series of index integers. <BR><BR>" & lf & _
                           "Path parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."

      _pFormatter.ContactURI = "contact@developer.example"
      _pFormatter.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      Return _pFormatter.HtmlFormat()
    End Function

#End Region

#Region " Identity "

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Fixed identifier returned by every instance.
        Dim _me As New Guid("{56C9C942-791F-4eeb-A4F0-82B93F1C0909}")

        Return _me
      End Get
    End Property

#End Region

  End Class

#End Region

End Namespace
