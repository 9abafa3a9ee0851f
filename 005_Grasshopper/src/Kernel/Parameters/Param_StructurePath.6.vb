' Defines a parameter holding data tree paths (GH_StructurePath), with support for persistent
' values. Viewport prompting is disabled, and so is the menu entry for prompting additional
' values; a single path is typed into a context-menu text box instead. As the user types,
' Menu_SinglePathValueTextChanged parses the text with GH_StructurePath.CastFrom and turns invalid
' input red. On Enter, Menu_SinglePathValueKeyDown runs the same parse, replaces the persistent
' data with the result and expires the solution.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Structure Path parameter class.
    ''' </summary>
    Public Class Param_StructurePath
        Inherits GH_PersistentParam(Of GH_StructurePath)

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the Param_StructurePath class.
        ''' </summary>
        Public Sub New()
            ' The description arguments are the display name, the nickname, the description text,
            ' and the category and subcategory ("Params", "Primitive").
            MyBase.New(New GH_InstanceDescription("数据路径", "Path", "包含一组数据树路径", "Params", "Primitive"))
        End Sub

#End Region

        ''' <summary>
        ''' This region overrides the typical Component Guid generator. Please do not modify.
        ''' </summary>
#Region "Format Tag (Guid)"
        ''' <summary>
        ''' Every instance returns this same literal, so the Guid identifies the type rather than an
        ''' individual object.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{56C9C942-791F-4eeb-A4F0-82B93F1C0909}")
            End Get
        End Property
#End Region

#Region "Preview"
#End Region

#Region "Baking"
#End Region

        ''' <summary>
        ''' Provides an instance of a new StructurePath goo object.
        ''' </summary>
        ''' <returns>Internal data.</returns>
        Protected Overloads Overrides Function InstantiateT() As GH_StructurePath
            Return New GH_StructurePath()
        End Function

        ''' <summary>
        ''' Both prompt overloads decline at once, so the parameter offers no viewport picking of
        ''' paths.
        ''' </summary>
        Protected Overloads Overrides Function Prompt_Singular(ByRef value As GH_StructurePath) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overloads Overrides Function Prompt_Plural(ByRef values As List(Of GH_StructurePath)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

#Region "UI related methods"

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' GH_Exposure is a flag set. The Or combines the tertiary level with the dropdown
                ' flag.
                Return GH_Exposure.tertiary Or GH_Exposure.dropdown
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_DataPath_24x24
            End Get
        End Property

        ''' <summary>
        ''' The empty body suppresses whatever the base class would append here, consistent with
        ''' Prompt_Plural returning cancel.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
            ' do not prompt for more.
        End Sub

        ''' <summary>
        ''' The text box is prefilled with the path text only when exactly one persistent value
        ''' exists; otherwise it starts empty.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
            Dim text As String = ""
            If (Me.PersistentDataCount = 1) Then
                Dim data = Me.PersistentData.FirstItem(False)
                If (data IsNot Nothing) Then
                    text = data.ToString()
                End If
            End If

            Dim menu As New ToolStripMenuItem(String.Format("设置一个{0}(&S)", Me.TypeName))
            ' Both handlers are wired: the key-down handler commits the value, and the
            ' text-changed handler gives live feedback on validity.
            Dim textBox As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(menu.DropDown, text, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_SinglePathValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Menu_SinglePathValueTextChanged), True, 200, True)

            Return menu
        End Function
        ''' <summary>
        ''' Live validation only; nothing is stored here. An empty box keeps the normal colour,
        ''' because committing it just clears the data. Any other text is parsed into a throwaway
        ''' path, and the text turns red when CastFrom fails.
        ''' </summary>
        Protected Sub Menu_SinglePathValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)
            If (iText.Length = 0) Then
                sender.TextBoxItem.ForeColor = SystemColors.WindowText
                Return
            End If

            Dim path As GH_StructurePath = New GH_StructurePath()
            If (path.CastFrom(iText)) Then
                sender.TextBoxItem.ForeColor = SystemColors.WindowText
            Else
                sender.TextBoxItem.ForeColor = Color.Red
            End If
        End Sub
        ''' <summary>
        ''' The persistent data is cleared before parsing. As a result, text that fails CastFrom
        ''' leaves the parameter empty rather than keeping the old path, and the red colouring from
        ''' the text-changed handler is the only visual hint beforehand.
        ''' </summary>
        Protected Sub Menu_SinglePathValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Enter
                    e.Handled = True
                    Me.PersistentData.Clear()
                    Dim text As String = sender.Text
                    If text.Length > 0 Then
                        Dim path As GH_StructurePath = New GH_StructurePath()
                        If (path.CastFrom(text)) Then
                            Me.PersistentData.Append(path)
                        End If
                    End If

                    ' The comparison is an exact match: either Shift alone or Control alone closes
                    ' the whole menu after committing, while a plain Enter leaves it open.
                    If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then sender.CloseEntireMenuStructure()
                    ' Recomputes the document so that downstream objects see the new persistent
                    ' path.
                    ExpireSolution(True)

                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub


#End Region

#Region "HTML Help"
        ''' <summary>
        ''' Assembles the help page: a title, a description of what tree paths are, and a remark
        ''' about failed conversions.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

            html.Title = "路径（Path）参数"
            html.Description = "表示一组数据树分枝路径。Grasshopper将数据存储在与分枝树结构不相似的分层列表中。数据树中的每个分枝都由一系列索引整数定义。<BR><BR>" & System.Environment.NewLine & "路径参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
            html.ContactURI = "support@vendor.example"

            html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function
#End Region

    End Class 'End class

End Namespace 'End namespace
