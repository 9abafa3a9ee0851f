' Implements a time-and-date parameter holding GH_Time values, wrapping incoming Date objects and
' offering no interactive prompt. The single-value menu item shows a text box that turns red while
' its text fails to parse as a time. On Enter it replaces the persistent data with the parsed
' value and raises a persistent-data change, then expires the solution. The connect-sources menu
' is extended with entries for two object types, identified by the GUIDs in the class attributes.
' Choosing one creates and connects a new instance, names it after this parameter and expires it.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Time Parameter Class.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{AB898D46-B8B3-4ED5-B28F-4F8047920262}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{F8A94819-1E2B-4D67-9100-9E983AC493CC}")>
  Public Class Param_Time
    Inherits GH_PersistentParam(Of GH_Time)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Time", "Time", "Contains a collection of times and dates", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Supplies an empty GH_Time whenever the base class needs a fresh instance of the parameter's
    ''' type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Time
      Return New GH_Time()
    End Function

    ''' <summary>
    ''' Only a boxed Date is converted here; any other input makes this override return Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Time
      If TypeOf (data) Is Date Then Return New GH_Time(CType(data, Date))
      Return Nothing
    End Function

    ''' <summary>
    ''' Both prompt overrides return cancel, so time values are set only through the menu text box.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Time) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Time)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Combines the secondary and dropdown flags into one exposure value.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Time_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim current_value = ""
      ' The box is prefilled only when exactly one persistent time exists; zero or several values
      ' leave it empty.
      If Me.PersistentDataCount = 1 Then
        Dim time = Me.PersistentData.FirstItem(False)
        If time IsNot Nothing Then current_value = time.ToString
      End If

      Dim time_item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Unlike a plain text entry, a text-changed handler is attached, so the input is validated
      ' on every keystroke.
      GH_DocumentObject.Menu_AppendTextItem(time_item.DropDown,
                                      current_value,
                                      AddressOf Menu_SingleTimeValueKeyDown,
                                      AddressOf Menu_SingleTimeValueTextChanged,
                                      True, 200, True)
      Return time_item
    End Function

    ''' <summary>
    ''' Colours the text box as feedback only; it never modifies persistent data.
    ''' </summary>
    Protected Sub Menu_SingleTimeValueTextChanged(sender As GH_MenuTextBox, iText As String)
      ' Empty text is treated as valid and shown in the normal window text colour instead of red.
      If iText.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      Dim date_value As New GH_Time()
      ' Parsing goes through a throwaway GH_Time's proxy; FromString returning False marks the
      ' text red, e.g. unparseable input turns red while a recognised date stays black.
      If (date_value.EmitProxy().FromString(iText)) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub

    ''' <summary>
    ''' Enter commits the parsed time as the sole persistent value; Escape closes the menu without
    ''' changes.
    ''' </summary>
    Protected Sub Menu_SingleTimeValueKeyDown(sender As GH_MenuTextBox, e As Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Windows.Forms.Keys.Enter
          e.Handled = True
          ' Data is cleared before parsing, so invalid or empty text leaves the parameter with no
          ' persistent value rather than keeping the old one.
          Me.PersistentData.Clear()
          Dim add_str = sender.Text
          If add_str.Length > 0 Then
            Dim time_proxy = New GH_Time().EmitProxy()
            ' A successful parse stores its result in the proxy's owner GH_Time, whose Value is
            ' copied into a new GH_Time for the persistent data.
            If time_proxy.FromString(add_str) Then Me.PersistentData.Append(New GH_Time(CType(time_proxy.ProxyOwner, GH_Time).Value))
          End If
          ' Raised after every Enter, including when parsing failed and the data is now empty.
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' Closes the menu only when exactly Shift or exactly Control is held; the solution is
          ' expired either way.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then sender.CloseEntireMenuStructure()
          Me.ExpireSolution(True)
        Case Windows.Forms.Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' The base entries come first, and the extra entries are appended below them in the same
    ''' drop-down.
    ''' </summary>
    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)

      ' Only objects the component server holds are offered.
      Dim stopWatchProxy As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{AB898D46-B8B3-4ED5-B28F-4F8047920262}"))
      If stopWatchProxy IsNot Nothing Then
        Dim stopWatchMenuItem = GH_DocumentObject.Menu_AppendItem(menu, stopWatchProxy.Desc.Name, AddressOf Menu_AppendConnectSource, stopWatchProxy.Icon)
        ' The proxy is kept in the item's Tag so the click handler can create the matching object
        ' without a second lookup.
        stopWatchMenuItem.Tag = stopWatchProxy
      End If

      Dim delayProxy As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{F8A94819-1E2B-4D67-9100-9E983AC493CC}"))
      If delayProxy IsNot Nothing Then
        Dim delayMenuItem = GH_DocumentObject.Menu_AppendItem(menu, delayProxy.Desc.Name, AddressOf Menu_AppendConnectSource, delayProxy.Icon)
        delayMenuItem.Tag = delayProxy
      End If
    End Sub

    ''' <summary>
    ''' Ignores clicks from anything that is not a menu item carrying an IGH_ObjectProxy in its Tag.
    ''' </summary>
    Private Sub Menu_AppendConnectSource(ByVal sender As Object, ByVal e As EventArgs)
      Dim proxyAsMenu As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If proxyAsMenu IsNot Nothing Then
        Dim proxy As IGH_ObjectProxy = TryCast(proxyAsMenu.Tag, IGH_ObjectProxy)
        If proxy IsNot Nothing Then
          Dim instanceOfObjectWithSolver As IGH_DocumentObject = proxy.CreateInstance
          ' The new object is only renamed and expired if ConnectNewObject reports success;
          ' otherwise nothing further happens to it.
          If ConnectNewObject(instanceOfObjectWithSolver) Then
            ' Gives the new source this parameter's Name as its nickname, so its label matches the
            ' parameter it feeds.
            instanceOfObjectWithSolver.NickName = Me.Name
            instanceOfObjectWithSolver.ExpireSolution(True)
          End If
        End If
      End If
    End Sub

#Region "UI elements"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Time parameter"
      html.Description = "Represents a collection of Time and Date values. Time parameters are capable of " +
                         "storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "https://discourse.example/"
      html.AddRemark("Time parameters are currently not used in any Grasshopper components. They are included for " +
                     "future functionality.",
                      GH_HtmlFormatterPalette.Black,
                      GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function
    ''' <summary>
    ''' Gets the Guid of this Grasshopper Component.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Parsed from one fixed literal on each call, so the identifier is always the same.
        Return New Guid("{81DFFF08-0C83-4f1b-A358-14791D642D9E}")
      End Get
    End Property

#End Region

  End Class

End Namespace
