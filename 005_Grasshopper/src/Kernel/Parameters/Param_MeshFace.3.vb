' Declares the parameter for single triangle or quad mesh faces stored as GH_MeshFace.
' Command-line prompts are refused. A single face can be typed into a context-menu text box, which
' is checked live with Primary conversion. On Enter it is rewritten through the expression syntax
' writer and parsed with Secondary conversion. The parsed value replaces the persistent data,
' after which the change is announced and the solution expired.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Provides a base class for mesh face parameters.
  ''' Derived classes store the data in Grasshopper.Kernel.Types.GH_MeshFace.
  ''' </summary>
  Public Class Param_MeshFace
    Inherits GH_PersistentParam(Of GH_MeshFace)

    ''' <summary>
    ''' Initializes a new instance of the Param_MeshFace class.
    ''' </summary>
    Public Sub New()
      ' Supplies name, nickname, description and grouping to the base class.
      MyBase.New(New GH_InstanceDescription("网格面", "Face", "包含一组三角形或四边形网格面", "参数", "几何"))
    End Sub


#Region "IGH_InstanceDescription"

    ''' <summary>
    ''' This region overrides the typical component interface.
    ''' </summary>

    Protected Overrides Function InstantiateT() As GH_MeshFace
      ' Blank face created whenever the base class needs an empty item.
      Return New GH_MeshFace()
    End Function

    ''' <summary>
    ''' Only a raw Rhino MeshFace struct is wrapped. Other input gets Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_MeshFace
      If TypeOf data Is MeshFace Then
        Return New GH_MeshFace(CType(data, MeshFace))
      End If

      Return Nothing
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Tertiary toolbar group, collapsed into a dropdown.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Not supported.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_MeshFace)) As GH_GetterResult
      ' Picking several faces in Rhino is not offered, so this returns cancel.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Not supported.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_MeshFace) As GH_GetterResult
      ' Picking a single face is refused the same way.
      Return GH_GetterResult.cancel
    End Function

#End Region


#Region "UI methods"

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim value As String = ""
      ' Pre-fills the box with the current face only when exactly one persistent item exists.
      If PersistentDataCount = 1 Then
        Dim mf As GH_MeshFace = PersistentData.FirstItem(False)
        If mf IsNot Nothing Then value = mf.ToString()
      End If
      Dim item As New ToolStripMenuItem

      item.Text = "设置一个 Mesh face"
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, value, _
              AddressOf Menu_SingleMeshFaceValueKeyDown, _
              AddressOf Menu_SingleMeshFaceValueTextChanged, _
              True, 200, True)

      Return item
    End Function

    ''' <summary>
    ''' Colours the box red while the text cannot be converted with Primary conversion. Empty text
    ''' stays neutral.
    ''' </summary>
    Protected Sub Menu_SingleMeshFaceValueTextChanged(sender As GH_MenuTextBox, text As String)
      If text.Length = 0 Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      Dim value As GH_MeshFace = Nothing
      If GH_Convert.ToGHMeshFace(text, GH_Conversion.Primary, value) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If
    End Sub

    Protected Sub Menu_SingleMeshFaceValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.[Return]
          Dim text As String = sender.Text
          ' The text is rewritten through the expression syntax writer and written back into the
          ' box before parsing, so the user sees the form that is actually parsed.
          text = Expressions.GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(text)
          sender.Text = text
          e.Handled = True
          ' Clearing comes first, so text that fails to convert leaves no persistent data.
          PersistentData.Clear()

          Dim value As GH_MeshFace = Nothing
          ' The commit parses with Secondary conversion, while the live colour check above uses
          ' Primary.
          If GH_Convert.ToGHMeshFace(text, GH_Conversion.Secondary, value) Then
            PersistentData.Append(value)
          End If

          ' The change is announced before the solution is expired. Shift or Control additionally
          ' closes the whole menu.
          OnObjectChanged(GH_ObjectEventType.PersistentData)

          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If

          ExpireSolution(True)
          Exit Select

        ' Escape only closes the menu; the data stays as it was.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
          Exit Select


      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Several faces are edited through the shared multiline text editor.
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

    Public Overrides ReadOnly Property TypeName As String
      Get
        ' Type name shown in menus and messages.
        Return "Mesh face"
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_MeshFace_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Help page with a short description and a remark on conversion errors.
      Dim html As New GH_HtmlFormatter(Me) With {.Title = "网格面 参数", .Description = "表示一组三维网格面。网格面参数是一种仅供网格组件使用的工具类型，几乎不向用户开放任何控制。", .ContactURI = "https://discourse.teltera.com/"
      }

      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Gets the GUID of this object.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identity of this parameter type in saved definitions.
        Return New Guid("{E02B3DA5-543A-46ac-A867-0BA6B0A524DE}")
      End Get
    End Property
  End Class
End Namespace
