' Defines the Time parameter, which stores GH_Time values and lets the user type one persistent
' date and time into its context menu. Parsing goes through the proxy that a fresh GH_Time emits.
' Menu_SingleTimeValueTextChanged uses the proxy's FromString to colour unparsable text red while
' typing, and Menu_SingleTimeValueKeyDown parses again on Enter, stores the result and starts a
' new solution. Neither viewport prompt does any picking.
Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Runtime

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Time
    Inherits GH_PersistentParam(Of GH_Time)
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Time", "Time", "Represents a collection of Time and Date values", "Params", "Primitive"))
    End Sub

#Region "Instantiate"
    Protected Overrides Function InstantiateT() As GH_Time
      Return New GH_Time
    End Function
#End Region

#Region "Prompt"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Time) As GH_GetterResult
      ' No viewport getter runs; the default GH_GetterResult value is returned.
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Time)) As GH_GetterResult
      Return Nothing
    End Function
#End Region

#Region "UI/Appearance"
    Public Overloads Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Time_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim str_val As String = ""
      ' The box is prefilled only when exactly one persistent value exists.
      If PersistentDataCount = 1 Then str_val = Me.Format(Me.PersistentData(0))

      Dim item As New System.Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", TypeName))
      Dim text_box As System.Windows.Forms.ToolStripTextBox = Grasshopper.Kernel.GH_DocumentObject.Menu_AppendGenericTextItem(item.DropDown, str_val, New GH_MenuTextBoxCollection.KeyDownEventHandler(AddressOf Me.Menu_SingleTimeValueKeyDown), New GH_MenuTextBoxCollection.TextChangedEventHandler(AddressOf Me.Menu_SingleTimeValueTextChanged), True, 200, True)
      Return item
    End Function

    Protected Sub Menu_SingleTimeValueTextChanged(ByVal sender As GH_MenuTextBoxCollection, ByVal iText As String)
      ' Empty text keeps the normal colour, because Enter on an empty box clears the data.
      If iText.Length = 0 Then
        DirectCast(sender.TextBoxItem, System.Windows.Forms.ToolStripControlHost).ForeColor = System.Drawing.SystemColors.WindowText
        Exit Sub
      End If

      ' The proxy parses the text into its own GH_Time, and only the success flag is used here.
      Dim goo As IGH_GooProxy = (New GH_Time()).EmitProxy
      If goo.FromString(iText) Then
        DirectCast(sender.TextBoxItem, System.Windows.Forms.ToolStripControlHost).ForeColor = System.Drawing.SystemColors.WindowText
      Else
        DirectCast(sender.TextBoxItem, System.Windows.Forms.ToolStripControlHost).ForeColor = System.Drawing.Color.Red
      End If
    End Sub
    Protected Sub Menu_SingleTimeValueKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case System.Windows.Forms.Keys.Escape
          sender.CloseEntireMenuStructure()
          Exit Select
        Case System.Windows.Forms.Keys.Enter
          e.Handled = True
          ' Data is cleared before parsing, so unparsable text leaves no persistent time behind.
          Me.ClearPersistentData()
          Dim iIn As String = sender.Text
          If iIn.Length > 0 Then
            Dim goo As IGH_GooProxy = (New GH_Time()).EmitProxy
            If goo.FromString(iIn) Then
              ' ProxyOwner is the GH_Time that the proxy filled while parsing; its Value is
              ' wrapped in a new GH_Time for storage.
              Dim gentity As GH_Time = goo.ProxyOwner
              Me.PersistentData.Add(New GH_Time(gentity.Value))
            End If
          End If
          ' Holding exactly Shift or exactly Control closes the menu; otherwise it stays open.
          If ((System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Shift) OrElse (System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Control)) Then sender.CloseEntireMenuStructure()
          ' Expires and recomputes so downstream objects see the change.
          Me.ExpireSolution(True)
          Exit Select
      End Select
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html_ As New GH_HtmlFormatter(Me)
      html_.Title = "Time parameter"
      html_.Description = "Represents a collection of Time and Date values. Time parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html_.ContactURI = "info@developer.example"

      html_.AddRemark("Time parameters are currently not used in any Grasshopper components. They are included for future functionality.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html_.HtmlFormat
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{81DFFF08-0C83-4f1b-A358-14791D642D9E}")
      End Get
    End Property
  End Class
End Namespace
