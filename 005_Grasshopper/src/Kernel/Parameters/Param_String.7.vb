' Defines a text parameter that stores GH_String items and can hold persistent (internalised)
' data. Incoming System.String values are wrapped directly by PreferredCast, and both viewport
' prompts are declined. Values are entered through the context menu instead:
' Menu_CustomSingleValueItem builds a text box seeded from a lone persistent item, and
' Menu_SingleStringValueKeyDown replaces the persistent data on Enter and expires the solution so
' the document recomputes. Editing several values at once is handed to the inherited multiline
' text editor.
Imports System
Imports System.Collections.Generic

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
    ''' String parameter class.
    ''' </summary>
    Public Class Param_String
        Inherits GH_PersistentParam(Of GH_String)

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the Param_String class.
        ''' </summary>
        Public Sub New()
            ' The description arguments are the display name, the nickname, the description text,
            ' and the category and subcategory ("Params", "Primitive").
            MyBase.New(New GH_InstanceDescription("文本", "Txt", "包含一组文本片段", "Params", "Primitive"))
        End Sub

#End Region

        ''' <summary>
        ''' This region overrides the typical Component Guid generator. Please do not modify.
        ''' </summary>
#Region "Format Tag (Guid)"
        ''' <summary>
        ''' This identifies the parameter type, not the instance: every Param_String returns this
        ''' same literal Guid.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{3EDE854E-C753-40eb-84CB-B48008F14FD4}")
            End Get
        End Property
#End Region

#Region "Preview"
#End Region

#Region "Baking"
#End Region

        ''' <summary>
        ''' Provides an instance of a new String goo object.
        ''' </summary>
        ''' <returns>Internal data.</returns>
        Protected Overloads Overrides Function InstantiateT() As GH_String
            Return New GH_String()
        End Function
        ''' <summary>
        ''' Shortcut conversion: a System.String is wrapped as it is, and any other input returns
        ''' Nothing to signal that this shortcut does not apply.
        ''' </summary>
        Protected Overloads Overrides Function PreferredCast(ByVal data As Object) As GH_String
            If TypeOf (data) Is String Then
                Return New GH_String(CType(data, String))
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' There is no interactive getter for text, so both prompt overloads report cancel without
        ''' assigning anything to the ByRef argument.
        ''' </summary>
        Protected Overloads Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overloads Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

#Region "UI related methods"

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_String_24x24
            End Get
        End Property

        ''' <summary>
        ''' Builds the menu item for setting a single value. The text box is prefilled only when
        ''' exactly one persistent value exists; with zero or several values it starts empty, and
        ''' committing it replaces the whole set.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim text As String = ""
            If (Me.PersistentDataCount = 1) Then
                Dim data = Me.PersistentData.FirstItem(False)
                If (data IsNot Nothing) Then
                    text = data.ToString()
                End If
            End If
            ' ToString on the goo could yield Nothing, and this ensures the text box always
            ' receives a real string.
            If (text Is Nothing) Then text = ""

            Dim menu As New ToolStripMenuItem(String.Format("设置一个{0}(&S)", Me.TypeName))
            ' Only a key-down handler is wired here. No text-changed validator is passed, because
            ' any string is acceptable text.
            Dim textBox As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(menu.DropDown, text, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_SingleStringValueKeyDown), Nothing, True, 200, True)

            Return menu
        End Function
        ''' <summary>
        ''' On Enter the persistent data is cleared first, and the typed text is appended only if it
        ''' is non-empty. An empty box therefore leaves the parameter with no persistent value.
        ''' Escape closes the menu without touching the data.
        ''' </summary>
        Protected Sub Menu_SingleStringValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Enter
                    e.Handled = True
                    Me.PersistentData.Clear()
                    Dim text As String = sender.Text
                    If (text.Length > 0) Then
                        Me.PersistentData.Append(New GH_String(text))
                    End If
                    ' The comparison is an exact match, so holding exactly Shift or exactly
                    ' Control while pressing Enter also closes the menu. A plain Enter, or
                    ' Shift+Control together, keeps the menu open.
                    If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
                    ' Expiring with recompute makes the document solve again using the new
                    ' persistent value.
                    ExpireSolution(True)

                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub

        ''' <summary>
        ''' Editing several values at once uses the inherited multiline text editor item.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Menu_CreateMultilineTextEditItem()
        End Function

#End Region

#Region "HTML Help"
        ''' <summary>
        ''' Assembles the help page for this parameter: a title, a description, and remarks about
        ''' expressions and about converting other data to text.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

            html.Title = "文本（Text）参数"
            html.Description = "表示一组文本片段。文本参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
            html.ContactURI = "support@vendor.example"

            html.AddRemark("虽然表达式能够创建字串数据，但文本参数没有内建表达式求值器。若要使用表达式组合字符串，则必须使用表达式电池(F(x), F(x,y), F(x,y,z) 等)。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("全部数据（空值数据除外）都可以转换为字串。请注意，转换算法通常由单独的类定义（Grasshopper，Rhino，OpenNurbs和DotNET类）提供，因此可能会以无效的方式表现。若你需要专门撰写字串，你应考虑使用表达式电池。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function
#End Region

    End Class 'End class

End Namespace 'End namespace
