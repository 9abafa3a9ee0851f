' Defines a parameter that holds data-tree paths as GH_StructurePath goo; its persistent value can
' be typed into a single text box in its menu. Each edit is checked by trying CastFrom on a
' throwaway path, and the text turns red if the cast fails. Enter clears the persistent data,
' appends the path if the text casts, and expires the solution. Both prompt overrides return
' cancel and the prompt-more menu entry is suppressed, so the text box is the only way shown here
' to set a value.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Represents an GH_Path parameter.
  ''' </summary>
  Public Class Param_StructurePath
    Inherits GH_PersistentParam(Of GH_StructurePath)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Data Path", "Path", "Contains a collection of data-tree paths", "Params", "Primitive"))
    End Sub

#Region " Custom UI "

    Protected Overrides Function InstantiateT() As GH_StructurePath
      Return New GH_StructurePath()
    End Function

    ''' <summary>
    ''' Prompt the user to create a new instance of this parameter.
    ''' </summary>
    ''' <param name="value">New instance created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_StructurePath) As GH_GetterResult
      ' No picker is shown; the call reports cancel and leaves value untouched.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user to create one or more instances of this parameter.
    ''' </summary>
    ''' <param name="values">New instances created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_StructurePath)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DataPath_24x24
      End Get
    End Property

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      '' Too dangerous... Because you can't really "prompt" for a GH_Path.
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim txt As String = ""
      ' The box is prefilled with the path text only when exactly one persistent path exists.
      If (Me.PersistentDataCount = 1) Then
        Dim path As GH_StructurePath = Me.PersistentData.FirstItem(False)
        If (path IsNot Nothing) Then
          txt = path.ToString
        End If
      End If
      Dim toolstripMenuItem As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      GH_DocumentObject.Menu_AppendTextItem(toolstripMenuItem.DropDown, txt, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Me.Menu_SinglePathValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Me.Menu_SinglePathValueTextChanged), True, 200, True)
      Return toolstripMenuItem
    End Function

    Protected Sub Menu_SinglePathValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)
      If (iText.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If
      ' Validation casts into a discarded instance, so typing never changes the stored data.
      If Not New GH_StructurePath().CastFrom(iText) Then
        sender.TextBoxItem.ForeColor = Color.Red
      Else
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      End If
    End Sub

    Protected Sub Menu_SinglePathValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        ' Keys.Enter and Keys.Return share the same key code, so this matches the same key as the
        ' number parameter's Return case.
        Case Keys.Enter
          e.Handled = True
          ' The data is cleared first, so empty or uncastable text leaves the parameter without
          ' persistent data.
          Me.PersistentData.Clear()
          Dim text As String = sender.Text
          If text.Length > 0 Then
            Dim path As GH_StructurePath = New GH_StructurePath()
            If path.CastFrom(text) Then Me.PersistentData.Append(path)
          End If
          ' Holding Shift or Control closes the whole menu; a plain Enter keeps it open.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          Me.ExpireSolution(True)
        Case Keys.Escape
          ' Escape closes the menu and leaves the persistent data as it was.
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

#End Region

    ''' <summary>
    ''' The help page has a title, a description and a single remark about failed conversions.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Path parameter",
        .Description = "Represents a collection of Data Tree branch paths. " &
                       "Grasshopper stores data in hierarchical lists not dissimilar " &
                       "to a branching tree structure. Every branch in the data tree is defined by " &
                       "a series of index integers. <BR><BR>" & Environment.NewLine &
                       "Path parameters are capable of storing persistent data. " &
                       "You can set the persistent records through the parameter menu.",
       .ContactURI = "https://support.example/"}

      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GUI.HTML.GH_HtmlFormatterPalette.Black,
                     GUI.HTML.GH_HtmlFormatterPalette.White)


      Return html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{56C9C942-791F-4eeb-A4F0-82B93F1C0909}")
      End Get
    End Property

  End Class
End Namespace
