' Defines the String parameter, which stores GH_String values and lets the user set one persistent
' string by typing into a text box in the parameter's context menu. Menu_CustomSingleValueItem
' builds that box, prefilled with the current value, and routes its key presses to
' Menu_SingleStringValueKeyDown, which replaces the persistent data and triggers a new solution.
' There is no viewport picking, and PreferredCast wraps raw .NET strings directly.
Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Runtime

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_String
    Inherits GH_PersistentParam(Of GH_String)
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("String", "Str", "Represents a collection of textual Strings", "Params", "Primitive"))
    End Sub

#Region "Instanating"
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_String
      ' Only actual String objects are wrapped here; any other type returns Nothing.
      If (TypeOf data Is String) Then
        Return New GH_String(CStr(data))
      End If
      Return Nothing
    End Function
#End Region

#Region "Prompting"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      ' Text cannot be picked in the viewport, so no getter runs and the default GH_GetterResult
      ' value is returned.
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return Nothing
    End Function
#End Region

#Region "UI/Appearance"
    Public Overloads Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_String_24x24
      End Get
    End Property

#Region "Textual specialisation"
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim str_val As String = ""
      ' The box is prefilled only when exactly one persistent value exists; with zero or several
      ' values it starts empty.
      If PersistentDataCount = 1 Then str_val = Me.Format(Me.PersistentData(0))
      ' Format can return Nothing, so that case is turned into an empty string before it reaches
      ' the text box.
      If str_val Is Nothing Then str_val = ""

      Dim item As New System.Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' No text-changed handler is passed, because every typed string is acceptable and none needs
      ' to be coloured as invalid.
      Dim text_box As System.Windows.Forms.ToolStripTextBox = Grasshopper.Kernel.GH_DocumentObject.Menu_AppendGenericTextItem(item.DropDown, str_val, New GH_MenuTextBoxCollection.KeyDownEventHandler(AddressOf Me.Menu_SingleStringValueKeyDown), Nothing, True, 200, True)
      Return item
    End Function
    Protected Sub Menu_SingleStringValueKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case System.Windows.Forms.Keys.Escape
          sender.CloseEntireMenuStructure()
          Exit Select
        Case System.Windows.Forms.Keys.Enter
          e.Handled = True
          ' Existing persistent values are cleared first, so Enter on an empty box leaves the
          ' parameter with no persistent data at all rather than an empty string.
          Me.ClearPersistentData()
          Dim iIn As String = sender.Text
          If iIn.Length > 0 Then Me.PersistentData.Add(New GH_String(iIn))
          ' The menu closes only when exactly Shift or exactly Control is held; a plain Enter
          ' keeps it open, and Shift plus Control together matches neither test.
          If ((System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Shift) OrElse (System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Control)) Then sender.CloseEntireMenuStructure()
          ' Expiring with a recompute sends the new value downstream.
          Me.ExpireSolution(True)
          Exit Select
      End Select
    End Sub
#End Region

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html_ As New GH_HtmlFormatter(Me)
      html_.Title = "String parameter"
      html_.Description = "Represents a collection of Strings. String parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html_.ContactURI = "info@developer.example"

      html_.AddRemark("Although expressions are capable of creating String data, the String parameter does not have in-build expression evaluators. If you want to compose Strings using expressions, you'll have to use the Expression Components (F(x), F(x,y), F(x,y,z) etc.)", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html_.AddRemark("All Data (except null data) can be converted to Strings. Note that the conversion algorithms are typically provided by the individual class definitions (both Grasshopper, Rhino, OpenNurbs and DotNET classes) and may therefore behave in a useless fashion. If you need to specifically compose Strings, you should consider using Expression Components.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html_.HtmlFormat
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3EDE854E-C753-40eb-84CB-B48008F14FD4}")
      End Get
    End Property
  End Class
End Namespace
