' Defines a persistent parameter holding data-tree path values, set through a context-menu text
' box rather than a viewport prompt. While the user types, the text-changed handler test-parses
' the text into a throwaway path and turns the text red when parsing fails. Enter parses the text
' again and stores the result as the only persistent value. Both handlers rely on
' GH_StructurePath.CastFrom, so the accepted syntax is whatever that method accepts.
Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports System.Drawing
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_StructurePath
    Inherits GH_PersistentParam(Of GH_StructurePath)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Data Path", "Path", "Contains a collection of data-tree paths", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_StructurePath
      Return New GH_StructurePath()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_StructurePath) As GH_GetterResult
      ' Paths cannot be picked in the viewport, so both prompts cancel.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_StructurePath)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The Or combines two flags: the tertiary group plus the dropdown flag.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DataPath_24x24
      End Get
    End Property

    ''' <summary>
    ''' Empty override, so whatever the base class would append here is left out of this parameter's
    ''' menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim value As String = ""

      ' The box is prefilled only when exactly one persistent path exists; otherwise it starts
      ' empty.
      If (Me.PersistentDataCount = 1) Then
        Dim first As GH_StructurePath = Me.PersistentData.FirstItem(False)
        If (Not (first) Is Nothing) Then
          value = first.ToString()
        End If
      End If

      Dim section As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Two handlers are attached: one that commits on key-down and one that validates the text
      ' live.
      Dim myTextBox As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(section.DropDown, value, AddressOf Me.Menu_SinglePathValueKeyDown, AddressOf Me.Menu_SinglePathValueTextChanged, True, 200, True)

      Return section
    End Function

    Protected Sub Menu_SinglePathValueTextChanged(ByVal sender As GUI.GH_MenuTextBox, ByVal iText As String)
      ' An empty box shows in the normal color, because committing it simply clears the data.
      If iText.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim xpath As New GH_StructurePath
        ' A fresh path is parsed only to test the text, and the parsed result is discarded.
        If (xpath.CastFrom(iText)) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub
    Protected Sub Menu_SinglePathValueKeyDown(ByVal sender As GUI.GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Enter
          e.Handled = True
          ' Data is cleared before parsing. So text that fails to parse leaves the parameter empty
          ' rather than keeping the old path.
          Me.PersistentData.Clear()

          Dim value As String = sender.Text
          If value.Length > 0 Then
            Dim g As New GH_StructurePath
            If (g.CastFrom(value)) Then
              Me.PersistentData.Append(g)
            End If
          End If

          ' Only Shift alone or Control alone closes the whole menu; a plain Enter leaves it open
          ' for further edits.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then
            sender.CloseEntireMenuStructure()
          End If

          ' Triggers a new solution whether or not a path was stored.
          Me.ExpireSolution(True)
          Exit Select
        Case Keys.Escape
          ' Escape closes the menus and leaves persistent data untouched.
          sender.CloseEntireMenuStructure()
          Exit Select
      End Select
    End Sub

    

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Path parameter"
      html.Description = "Represents a collection of Data Tree branch paths. Grasshopper stores data in hierarchical lists not dissimilar to a branching tree structure. Every branch " & _
      "in the data tree is defined by a series of index integers. " & _
      "<BR><BR>" & System.Environment.NewLine & _
      "Path parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "support@maker.example"
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier linking saved documents to this parameter type; it must stay unchanged.
        Return New Guid("{56C9C942-791F-4eeb-A4F0-82B93F1C0909}")
      End Get
    End Property

  End Class

End Namespace
