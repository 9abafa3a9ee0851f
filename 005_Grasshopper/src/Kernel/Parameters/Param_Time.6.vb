' Defines a date-and-time parameter holding GH_Time values, with support for persistent data.
' Boxed DateTime values are wrapped directly by PreferredCast, and viewport prompts are declined.
' A single value is typed into a context-menu text box. The text-changed handler test-parses it
' through a GH_Time proxy and turns failures red. The Enter handler repeats that parse, replaces
' the persistent data, raises a persistent-data change event and expires the solution. Several
' values are edited with the inherited multiline editor.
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
    ''' Represents a Time parameter.
    ''' </summary>
    Public Class Param_Time
        Inherits GH_PersistentParam(Of GH_Time)

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the Param_Time class.
        ''' </summary>
        Public Sub New()
            ' The description arguments are the display name, the nickname, the description text,
            ' and the category and subcategory ("Params", "Primitive").
            MyBase.New(New GH_InstanceDescription("时间", "Time", "包含一组时间和日期", "Params", "Primitive"))
        End Sub

#End Region

        ''' <summary>
        ''' This region overrides the typical Component Guid generator. Please do not modify.
        ''' </summary>
#Region "Format Tag (Guid)"
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Every instance returns this same literal Guid, so it identifies the type rather
                ' than an individual object.
                Return New Guid("{81DFFF08-0C83-4f1b-A358-14791D642D9E}")
            End Get
        End Property
#End Region

#Region "Preview"
#End Region

#Region "Baking"
#End Region

        ''' <summary>
        ''' Provides an instance of a new Time goo object.
        ''' </summary>
        ''' <returns>Internal data.</returns>
        Protected Overloads Overrides Function InstantiateT() As GH_Time
            Return New GH_Time()
        End Function
        ''' <summary>
        ''' Date is the VB keyword for System.DateTime, so this matches boxed DateTime values. Any
        ''' other type returns Nothing.
        ''' </summary>
        Protected Overloads Overrides Function PreferredCast(ByVal data As Object) As GH_Time
            If TypeOf (data) Is Date Then
                Return New GH_Time(CType(data, DateTime))
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' No interactive time getter exists, so both prompt overloads report cancel and leave the
        ''' ByRef argument unassigned.
        ''' </summary>
        Protected Overloads Overrides Function Prompt_Singular(ByRef value As GH_Time) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overloads Overrides Function Prompt_Plural(ByRef value As List(Of GH_Time)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

#Region "UI related methods"

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Combines the secondary exposure level with the dropdown flag.
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Time_24x24
            End Get
        End Property

        ''' <summary>
        ''' The text box is prefilled with the value's string form only when exactly one persistent
        ''' value exists; otherwise it starts empty.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim text As String = ""
            If (Me.PersistentDataCount = 1) Then
                Dim data = Me.PersistentData.FirstItem(False)
                If (data IsNot Nothing) Then
                    text = data.ToString()
                End If
            End If

            Dim menu As New ToolStripMenuItem(String.Format("设置一个{0}(&S)", Me.TypeName))
            Dim textBox As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(menu.DropDown, text, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_SingleTimeValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Menu_SingleTimeValueTextChanged), True, 200, True)

            Return menu
        End Function
        ''' <summary>
        ''' Uses the same proxy parse as the commit handler, so red text here means that pressing
        ''' Enter would store nothing. An empty box stays the normal colour because committing it
        ''' simply clears the data.
        ''' </summary>
        Protected Sub Menu_SingleTimeValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)
            If (iText.Length = 0) Then
                sender.TextBoxItem.ForeColor = SystemColors.WindowText
                Return
            End If

            ' FromString writes into the proxy's owner, here a throwaway GH_Time that is discarded
            ' after the check.
            Dim proxy As IGH_GooProxy = (New GH_Time()).EmitProxy()
            If (proxy.FromString(iText)) Then
                sender.TextBoxItem.ForeColor = SystemColors.WindowText
            Else
                sender.TextBoxItem.ForeColor = Color.Red
            End If
        End Sub
        Protected Sub Menu_SingleTimeValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Enter
                    e.Handled = True
                    ' The data is cleared before parsing, so text that fails FromString leaves the
                    ' parameter with no persistent value.
                    Me.PersistentData.Clear()
                    Dim text As String = sender.Text
                    If (text.Length > 0) Then
                        Dim proxy As IGH_GooProxy = (New GH_Time()).EmitProxy()
                        If (proxy.FromString(text)) Then
                            ' After a successful FromString, the parsed value is held by the
                            ' proxy's owner. A new GH_Time is built from that value and appended.
                            Me.PersistentData.Append(New GH_Time(DirectCast(proxy.ProxyOwner, GH_Time).Value))
                        End If
                    End If
                    ' Raises the persistent-data change event before the menu may close and before
                    ' the solution is expired.
                    OnObjectChanged(GH_ObjectEventType.PersistentData)

                    ' The comparison is an exact match: either Shift alone or Control alone closes
                    ' the whole menu, while a plain Enter keeps it open.
                    If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then sender.CloseEntireMenuStructure()
                    ' Recomputes the document so that downstream objects receive the new time
                    ' value.
                    ExpireSolution(True)

                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub

        ''' <summary>
        ''' Editing several values at once goes through the inherited multiline text editor item.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Menu_CreateMultilineTextEditItem()
        End Function


#End Region

#Region "HTML Help"
        ''' <summary>
        ''' Assembles the help page: a title, a description, and one remark about how time
        ''' parameters are used.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

            html.Title = "时间（Time）参数"
            html.Description = "表示一组时间和日期值。时间参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
            html.ContactURI = "support@vendor.example"

            html.AddRemark("任何Grasshopper电池目前不使用时间参数。它们被包含在未来的功能中。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function
#End Region

    End Class 'End class

End Namespace 'End namespace
