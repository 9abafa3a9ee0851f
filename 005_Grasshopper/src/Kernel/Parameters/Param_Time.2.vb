' Persistent time parameter that converts incoming data to Date values and offers a single text
' box in its menu. PreferredCast wraps whatever GH_Convert.ToTime accepts. Both Rhino prompts
' return cancel, and no multi-value editor is supplied. The menu box is seeded from the first
' persistent value, but both of its handlers are empty, so typing stores nothing.
' Menu_AppendConnectSources is overridden with an empty body, so no connect-sources items are
' added.
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a time parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{AB898D46-B8B3-4ED5-B28F-4F8047920262}")> _
  <ParameterAutocomplete(GH_ParameterSide.Input, "{F8A94819-1E2B-4D67-9100-9E983AC493CC}")> _
  Public Class Param_Time
    Inherits GH_PersistentParam(Of GH_Time)

    Protected Overrides Function InstantiateT() As GH_Time
      Return New GH_Time()
    End Function

#Region "Casting"

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Time
      Dim buf As Object = Nothing
      ' Anything GH_Convert can read as a time under GH_Conversion.Both is wrapped in a new
      ' GH_Time. Otherwise Nothing is returned.
      If GH_Convert.ToTime(data, buf, GH_Conversion.Both) Then
        Return New GH_Time(CType(buf, Date))
      End If
      Return Nothing
    End Function

#End Region

#Region "Data"

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Time) As GH_GetterResult
      ' No Rhino prompt for times; both prompts report cancel and leave their argument untouched.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Time)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "UI"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Placed in the secondary group and also flagged obscure.
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

#End Region

#Region "Icon Display"

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.IconPanel_TimeLit_Param
      End Get
    End Property

#End Region

#Region "Menu Append Handlers"

    ''' <summary>
    ''' Appends the editor to the stack.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' FirstItem.Value is read without a Nothing check, so a persistent value is expected
      ' whenever the menu is built. The text-changed handler comes before the key-down handler.
      Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendTextItem(Instances.DocumentEditor, Persistent_Data.FirstItem.Value, AddressOf Menu_SingleTimeValueTextChanged, AddressOf Menu_SingleTimeValueKeyDown, True, 25, True)
      Return item
    End Function

    Protected Sub Menu_SingleTimeValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)

    End Sub

    Protected Sub Menu_SingleTimeValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)

    End Sub
#End Region

#Region "Data Preview"

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Nothing here means no multi-value editor item.
      Return Nothing
    End Function

    ''' <summary>
    ''' The empty body means the menu gets no connect-sources entries for this parameter.
    ''' </summary>
    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)

    End Sub
#End Region

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' Without a help server, or with a browser other than "Grasshopper", the fixed fallback
      ' address is returned. Otherwise the bundled time page goes through ReplacePageContent.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_time
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

    ''' <summary>
    ''' Represents this Parameter's Unique ID
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A fixed literal, identical for all instances.
        Return New Guid("b5519c27-e56f-4231-98c9-2080f21e4d80")
      End Get
    End Property

  End Class
End Namespace
