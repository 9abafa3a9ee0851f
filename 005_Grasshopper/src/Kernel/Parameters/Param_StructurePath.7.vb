' Defines the Data Path parameter, which stores GH_StructurePath values and lets the user type one
' persistent path into its context menu. The text box built by Menu_CustomSingleValueItem has two
' handlers: Menu_SinglePathValueTextChanged turns the text red while it fails to parse, and
' Menu_SinglePathValueKeyDown parses it again on Enter, stores it if it is valid and starts a new
' solution. Both handlers use GH_StructurePath.CastFrom, so the colour shown while typing matches
' what Enter will accept.
Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Runtime

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_StructurePath
    Inherits GH_PersistentParam(Of GH_StructurePath)
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Data Path", "Path", "Represents a collection of Data Structure Paths", "Params", "Primitive"))
    End Sub

#Region "Instanating"
    Protected Overrides Function InstantiateT() As GH_StructurePath
      Return New GH_StructurePath
    End Function
    Private m_sExpression As Object = Nothing

#End Region

#Region "Prompting"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_StructurePath) As GH_GetterResult
      ' Paths cannot be picked in the viewport, so no getter runs and the default GH_GetterResult
      ' value is returned.
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_StructurePath)) As GH_GetterResult
      Return Nothing
    End Function
#End Region

#Region "UI/Appearance"
    Public Overloads Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DataPath_24x24
      End Get
    End Property

    ''' <summary>
    ''' The body is empty, so this parameter adds no further prompt items to its menu here.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      'We need to do nothing here. This totally overrides 
    End Sub
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim str_val As String = ""
      ' The box is prefilled only when exactly one persistent path exists.
      If PersistentDataCount = 1 Then str_val = Me.Format(Me.PersistentData(0))

      Dim item As New System.Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", TypeName))
      Dim text_box As System.Windows.Forms.ToolStripTextBox = Grasshopper.Kernel.GH_DocumentObject.Menu_AppendGenericTextItem(item.DropDown, str_val, New GH_MenuTextBoxCollection.KeyDownEventHandler(AddressOf Me.Menu_SinglePathValueKeyDown), New GH_MenuTextBoxCollection.TextChangedEventHandler(AddressOf Me.Menu_SinglePathValueTextChanged), True, 200, True)
      Return item
    End Function

    Protected Sub Menu_SinglePathValueTextChanged(ByVal sender As GH_MenuTextBoxCollection, ByVal iText As String)
      ' An empty box keeps the normal colour, because Enter on empty text is a valid way to clear
      ' the data.
      If iText.Length = 0 Then
        DirectCast(sender.TextBoxItem, System.Windows.Forms.ToolStripControlHost).ForeColor = System.Drawing.SystemColors.WindowText
        Exit Sub
      End If

      ' This path is cast only to test whether the text is valid, and it is discarded whether the
      ' cast succeeds or fails.
      Dim data As New GH_StructurePath
      If data.CastFrom(iText) Then
        DirectCast(sender.TextBoxItem, System.Windows.Forms.ToolStripControlHost).ForeColor = System.Drawing.SystemColors.WindowText
      Else
        DirectCast(sender.TextBoxItem, System.Windows.Forms.ToolStripControlHost).ForeColor = System.Drawing.Color.Red
      End If
    End Sub
    Protected Sub Menu_SinglePathValueKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case System.Windows.Forms.Keys.Escape
          sender.CloseEntireMenuStructure()
          Exit Select
        Case System.Windows.Forms.Keys.Enter
          e.Handled = True
          ' Data is cleared before parsing, so text that fails CastFrom leaves the parameter empty
          ' rather than keeping the old path.
          Me.ClearPersistentData()
          Dim iIn As String = sender.Text
          If iIn.Length > 0 Then
            Dim path As New Grasshopper.Kernel.Types.GH_StructurePath
            If path.CastFrom(iIn) Then
              Me.PersistentData.Add(path)
            End If
          End If
          ' Holding exactly Shift or exactly Control closes the menu; otherwise it stays open for
          ' another edit.
          If ((System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Shift) OrElse (System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Control)) Then sender.CloseEntireMenuStructure()
          ' Expires and recomputes so downstream objects see the new path, or see that it is gone.
          Me.ExpireSolution(True)
          Exit Select
      End Select
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html_ As New GH_HtmlFormatter(Me)
      html_.Title = "Path parameter"
      html_.Description = "Represents a collection of Data Tree branch paths. Grasshopper stores data in hierarchical lists not dissimilar to a branching tree structure. Every branch in the data tree is defined by a series of index integers. <BR><BR>" & lf & "Path parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html_.ContactURI = "info@developer.example"

      html_.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html_.HtmlFormat
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{56C9C942-791F-4eeb-A4F0-82B93F1C0909}")
      End Get
    End Property

  End Class
End Namespace
