' Defines two persistent parameters that are edited only through a text box in their context
' menus, since their interactive getters always cancel. Param_StructurePath stores data-tree paths
' parsed with CastFrom. Param_Complex stores complex numbers parsed through a GH_ComplexNumber
' proxy, and is an expression parameter, so its values go out to and come back from GH_Variant. In
' both, text-changed handlers only colour the box, and the Return key replaces the persistent data
' with at most one parsed value and expires the solution.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_StructurePath
    Inherits GH_PersistentParam(Of GH_StructurePath)

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Data Path", "Path", "Contains a collection of data-tree paths", "Params", "Primitive"))
    End Sub

#End Region

#Region "IO"

    Protected Overrides Function InstantiateT() As GH_StructurePath
      Return New GH_StructurePath()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_StructurePath) As GH_GetterResult
      ' Cancelling turns off interactive picking, so paths can only be entered as text in the
      ' menu.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_StructurePath)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "UI"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DataPath_24x24
      End Get
    End Property

    ''' <summary>
    ''' Empty on purpose, so no further prompt items are added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'Nothing to do.
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim str As String = ""
      ' The box starts with the stored path only when exactly one path exists. Otherwise it starts
      ' empty.
      If Me.PersistentDataCount = 1 Then
        Dim first As GH_StructurePath
        first = Me.PersistentData.FirstItem
        If Not (first Is Nothing) Then str = first.ToString()
      End If
      Dim ItemText As String = String.Format("Set {0}", TypeName)
      Dim ParentMenu As New ToolStripMenuItem(ItemText)
      Menu_AppendTextItem(ParentMenu.DropDown, str, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Me.Menu_SinglePathValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Me.Menu_SinglePathValueTextChanged), True, 200, True)
      Return ParentMenu
    End Function

    Protected Sub Menu_SinglePathValueTextChanged(sender As GH_MenuTextBox, iText As String)

      ' Empty text is shown as valid, since committing it only clears the stored data.
      If iText.Length = 0 Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Exit Sub
      End If
      Dim gh_Structurepath As GH_StructurePath = New GH_StructurePath()
      If gh_Structurepath.CastFrom(iText) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Exit Sub
      End If
      ' Red marks text that CastFrom cannot turn into a path. The stored data is left alone until
      ' Return is pressed.
      DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red

    End Sub

    Protected Sub Menu_SinglePathValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)

      Dim keyCode As Keys = e.KeyCode
      ' Only Return commits. Escape closes the whole menu, and every other key is left to the text
      ' box.
      If keyCode <> Keys.[Return] Then
        If keyCode = Keys.Escape Then
          sender.CloseEntireMenuStructure()
        End If
        Return
      End If
      e.Handled = True
      ' Cleared before parsing, so unparsable or empty input leaves no persistent path at all.
      Me.PersistentData.Clear()
      Dim str As String = sender.Text
      If str.Length > 0 Then
        Dim gh_StructurePath As GH_StructurePath = New GH_StructurePath()
        If gh_StructurePath.CastFrom(str) Then Me.PersistentData.Append(gh_StructurePath)
      End If
      ' Shift or Control closes the menu after committing. A plain Return keeps it open.
      If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then sender.CloseEntireMenuStructure()
      Me.ExpireSolution(True)
    End Sub

#End Region

#Region "Documentation"

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim S = String.Concat("Represents a collection of Data Tree branch paths. ",
                            "Grasshopper stores data in hierarchical lists not dissimilar to a branching tree structure. Every branch in the data tree is defined by a series of index integers. <BR><BR>",
                            Environment.NewLine,
                            "Path parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.")
      Dim H As New GH_HtmlFormatter(Me) With {
          .Title = "Path parameter",
          .Description = S,
          .ContactURI = "https://discourse.teltera.com/"
      }
      H.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion")

      Return H.HtmlFormat()

    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{56C9C942-791F-4eeb-A4F0-82B93F1C0909}")
      End Get
    End Property
  End Class
  ''' <summary>
  ''' The value is converted through GH_Variant, the form that expression evaluation works on, and
  ''' the result is converted back afterwards.
  ''' </summary>
  Public Class Param_Complex
    Inherits GH_ExpressionParam(Of GH_ComplexNumber)

#Region "Constructor"

    Public Sub New()
      MyBase.New("Complex", "C", "Contains a collection of complex numbers", "Params", "Primitive")
    End Sub

#End Region

#Region "IO"

    Protected Overrides Function InstantiateT() As GH_ComplexNumber
      Return New GH_ComplexNumber()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ComplexNumber) As GH_GetterResult
      ' Always cancelled, so complex values are entered only through the menu text box.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_ComplexNumber)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function ConvertT2Var(T As GH_ComplexNumber) As GH_Variant
      ' Wraps the stored Complex value in a variant so that an expression can work on it.
      Return New GH_Variant(T.Value)
    End Function

    ''' <summary>
    ''' Complex, real and integer variants convert back; real and integer values get a zero
    ''' imaginary part. Nothing, or any other result type, yields Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_ComplexNumber
      If var Is Nothing Then Return Nothing
      Select Case var.Type
        Case GH_VariantType.complex
          Return New GH_ComplexNumber(var._Complex)
        Case GH_VariantType.double, GH_VariantType.int
          ' Integer results are read through the _Double field too, so an integer variant of 3
          ' becomes the complex number 3 + 0i.
          Return New GH_ComplexNumber(New Complex(var._Double, 0.0))
      End Select
      Return Nothing
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_ComplexNumber

      ' Only a raw Complex value gets wrapped here. Any other object gives Nothing.
      If TypeOf data Is Complex Then Return New GH_ComplexNumber(DirectCast(data, Complex))
      Return Nothing

    End Function

#End Region

#Region "UI"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Complex_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim str As String = ""
      ' The box starts with the stored value only when exactly one complex number is stored.
      If Me.PersistentDataCount = 1 Then
        Dim first As GH_ComplexNumber
        first = Me.PersistentData.FirstItem
        If Not (first Is Nothing) Then str = first.ToString
      End If
      Dim ItemText As String = String.Format("Set {0}", TypeName)
      Dim ParentMenu As New ToolStripMenuItem(ItemText)
      Menu_AppendTextItem(ParentMenu.DropDown, str, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Me.Menu_SingleDoubleValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Me.Menu_SingleComplexValueTextChanged), True, 200, True)
      Return ParentMenu
    End Function

    Protected Sub Menu_SingleComplexValueTextChanged(sender As GH_MenuTextBox, text As String)

      If text.Length = 0 Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Exit Sub
      End If

      ' A fresh proxy parses the text with FromString, so the check never touches the stored data.
      Dim goo As IGH_GooProxy = New GH_ComplexNumber().EmitProxy

      If goo.FromString(text) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If

    End Sub

    Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)

      Dim keyCode As Keys = e.KeyCode
      If keyCode <> Keys.[Return] Then
        If keyCode = Keys.Escape Then
          sender.CloseEntireMenuStructure()
        End If
        Return
      End If
      ' Recorded before Clear, so the event is taken while the old values are still in place.
      RecordPersistentDataEvent("Set complex")
      e.Handled = True
      Me.PersistentData.Clear()
      Dim str As String = sender.Text
      If str.Length > 0 Then

        Dim item As IGH_GooProxy = New GH_ComplexNumber().EmitProxy

        ' On success FromString has loaded the proxy's owner, and DuplicateComplex of that owner
        ' is what gets appended. Failed parsing leaves the data empty.
        If item.FromString(str) Then Me.PersistentData.Append(DirectCast(item.ProxyOwner, GH_ComplexNumber).DuplicateComplex())
      End If
      If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then sender.CloseEntireMenuStructure()
      ' Unlike the path parameter, this handler also triggers an auto-save before expiring the
      ' solution.
      Me.TriggerAutoSave()
      Me.ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Returns Nothing, so this parameter supplies no multi-value menu entry.
      Return Nothing
    End Function

#End Region

#Region "Documentation"

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim S = "Represents a collection of complex numbers. Complex parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."

      Dim H As New GH_HtmlFormatter(Me) With {
          .Title = "Complex parameter",
          .Description = S,
          .ContactURI = "https://discourse.teltera.com/"
      }
      H.AddRemark(String.Concat("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers. <BR> ",
                                Environment.NewLine,
                                "If the result of an expression is not a valid complex number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line."))
      H.AddRemark("Complex parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.")
      H.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion")

      Return H.HtmlFormat()

    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{476C0CF8-BC3C-4f1c-A61A-6E91E1F8B91E}")
      End Get
    End Property

  End Class
End Namespace
