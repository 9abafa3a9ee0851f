' A parameter that holds individual mesh faces wrapped as GH_MeshFace values. It offers no
' viewport picking, so persistent values come only from the context menu. The single-value menu
' item is a text box. It colours its text red while the text fails to parse. On Enter, it rewrites
' the text, replaces the stored data with the parsed face, raises a change event and expires the
' solution. The multi-value menu item is a multiline text editor.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI

Imports Rhino.Geometry
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Grasshopper Mesh Face parameter.
  ''' </summary>
  Public Class Param_MeshFace
      Inherits GH_PersistentParam(Of GH_MeshFace)

#Region "Construction"

      ''' <summary>
      ''' Initializes a new instance of the Param_MeshFace class.
      ''' </summary>
      Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesh Face", "Face", "Contains a collection of triangle or quad mesh faces", "Params", "Geometry"))
    End Sub

#End Region

#Region "Convertion Methods"

    Protected Overrides Function InstantiateT() As GH_MeshFace
      Return New GH_MeshFace()
    End Function

    ''' <summary>
    ''' Only a Rhino MeshFace is wrapped. Other input returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_MeshFace
      If TypeOf data Is MeshFace Then Return New GH_MeshFace(DirectCast(data, MeshFace))

      Return Nothing
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Combines two exposure flags, placing the parameter at tertiary level with the dropdown flag.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Mesh face"
      End Get
    End Property

#End Region

#Region "User Interaction"

    ''' <summary>
    ''' Faces cannot be picked in the viewport, so both prompts report cancel at once and leave
    ''' their argument untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_MeshFace)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_MeshFace) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "Menu Capture"

    ''' <summary>
    ''' The text box is pre-filled only when exactly one persistent value exists. With zero or
    ''' several values it starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim sDefault As String = ""
      If PersistentDataCount = 1 Then
        Dim face As GH_MeshFace = PersistentData.FirstItem(False)
        If face IsNot Nothing Then sDefault = face.ToString()
      End If

      Dim setFace As ToolStripMenuItem = New ToolStripMenuItem("Set Mesh face")
      Menu_AppendTextItem(setFace.DropDown, sDefault, AddressOf Menu_SingleMeshFaceValueKeyDown, AddressOf Menu_SingleMeshFaceValueTextChanged, True, 200, True)

      Return setFace
    End Function

    ''' <summary>
    ''' Empty text is shown in the normal colour. Other text turns red when a Primary-level
    ''' conversion fails. Enter parses at the Secondary level, so red text can still be accepted.
    ''' </summary>
    Protected Sub Menu_SingleMeshFaceValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      If text.Length = 0 Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      Dim face As GH_MeshFace = Nothing
      If GH_Convert.ToGHMeshFace(text, GH_Conversion.Primary, face) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If
    End Sub

    ''' <summary>
    ''' Escape closes the whole menu and leaves the stored data unchanged.
    ''' </summary>
    Protected Sub Menu_SingleMeshFaceValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode

        Case Keys.Escape
          sender.CloseEntireMenuStructure()

        Case Keys.Enter
          Dim sValue As String = sender.Text
          ' The rewritten text is written back into the box before parsing, so the user sees the
          ' form that is actually parsed.
          sValue = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(sValue)
          sender.Text = sValue
          e.Handled = True
          ' The data is cleared before parsing. If conversion fails, the parameter is left with no
          ' persistent data.
          PersistentData.Clear()

          Dim face As GH_MeshFace = Nothing
          If GH_Convert.ToGHMeshFace(sValue, GH_Conversion.Secondary, face) Then PersistentData.Append(face)

          ' The change event fires whether or not a face was appended.
          OnObjectChanged(GH_ObjectEventType.PersistentData)

          ' Only Shift alone or Control alone closes the menu; without a modifier it stays open
          ' for further edits. The solution expires in every case.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then sender.CloseEntireMenuStructure()
          ExpireSolution(True)

      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

#Region "Icon and Help"

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_MeshFace_24x24
      End Get
    End Property

    ''' <summary>
    ''' Builds a short help page with one remark about failed conversions.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Mesh face parameter"
      html.Description = "Represents a collection of 3D mesh faces. Mesh face parameters are a utility type that is used for mesh components. It exposes almost no user control."
      html.ContactURI = "https://forum.example/"

      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Parsed from a fixed literal, so the identifier is the same on every read.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{E02B3DA5-543A-46ac-A867-0BA6B0A524DE}")
        End Get
    End Property

#End Region

  End Class
End Namespace
