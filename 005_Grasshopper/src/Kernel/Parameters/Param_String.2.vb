' Persistent string parameter that converts incoming data to text. It offers a single-value text
' box in its menu instead of Rhino prompts, and both prompts return cancel. The menu editor starts
' from the first persistent value, or from empty text. Its key handler only checks that the typed
' text converts and throws when it does not. No multi-value editor is supplied.
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a special parameter for manipulating strings
  ''' </summary>
  Public Class Param_String
    Inherits GH_PersistentParam(Of GH_String)

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    ''' <summary>
    ''' Represents this Parameter's Unique ID
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("FAE565A6-09FB-42d7-8BC1-301E4F30B0AE")
      End Get
    End Property

#Region "Casting"

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_String
      Dim buf As Object = Nothing
      ' Anything GH_Convert can turn into text under GH_Conversion.Both is wrapped in a new
      ' GH_String. On failure, Nothing signals that the preferred cast did not apply.
      If GH_Convert.ToString(data, buf, GH_Conversion.Both) Then
        Return New GH_String(CStr(buf))
      End If
      Return Nothing
    End Function

#End Region

#Region "Data"

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      ' No Rhino prompt exists for strings, so the singular request reports cancel.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      ' The plural request likewise reports cancel and leaves the list unchanged.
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
        Return My.Resources.IconPanel_String_Param
      End Get
    End Property
#End Region

#Region "Menu Append Handlers"
    ''' <summary>
    ''' Appends the editor to the stack.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' When no persistent value is stored, the editor starts out empty.
      ' There is no text-changed handler; only key presses are passed on.
      Dim first As GH_String = Persistent_Data.FirstItem
      ' With no persistent data FirstItem is Nothing, and the box starts empty.
      Dim text As String = If(first Is Nothing, String.Empty, first.Value)
      Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendTextItem(Instances.DocumentEditor, text, Nothing, AddressOf Menu_SingleStringValueKeyDown, True, 25, True)
      Return item
    End Function
    Protected Sub Menu_SingleStringValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
      ' Runs on each key press. The converted text goes into a local that is never stored, so
      ' typing changes no persistent data.
      Dim value As String = sender.Text
      Dim mutable_value As String = Nothing
      If Not GH_Convert.ToString(value, mutable_value, GH_Conversion.Both) Then
        ' A failed conversion throws from inside the key handler.
        Throw New Exception("Conversion failed")
      End If
    End Sub
#End Region

#Region "Data Preview"


    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Nothing here means no multi-value editor item.
      Return Nothing
    End Function

#End Region

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' Without a help server, or with a browser other than "Grasshopper", the fixed fallback
      ' address is returned. Otherwise the bundled string page goes through the server.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_string
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

  End Class
End Namespace
