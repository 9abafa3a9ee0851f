' Holds one Boolean inside a GH_Boolean and exposes it as a floating parameter with local data,
' hidden from the toolbar. Each solution pass replaces the volatile data with a single new
' GH_Boolean built from the current value. The value changes through two context menu items or
' through the attributes' double-click; every path records undo, expires the layout and
' recomputes. The value is saved under "SwitchValue" and can also be saved and restored as
' "True"/"False" text through the state interface.
Imports System.Windows.Forms
Imports System.Drawing
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports GH_IO.Serialization
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Special

  Public Class GH_BooleanSwitch_Obsolete
    Inherits GH_Param(Of GH_Boolean)
    Implements IGH_StateAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_BooleanSwitchAttributesObsolete(Me)
    End Sub

    ''' <summary>
    ''' This instance is kept for the object's lifetime; SwitchValue reads and writes its Value
    ''' rather than replacing it.
    ''' </summary>
    Private m_switch As GH_Boolean = New GH_Boolean(False)

    ''' <summary>
    ''' The output is cleared and then gets one fresh GH_Boolean made from SwitchValue, so
    ''' downstream objects never receive m_switch itself.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Clear()
      m_data.Append(New GH_Boolean(SwitchValue))
    End Sub

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property DataType As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property

    Public Property SwitchValue As Boolean
      Get
        Return m_switch.Value
      End Get
      Set(ByVal value As Boolean)
        m_switch.Value = value
      End Set
    End Property

    ''' <summary>
    ''' Builds the help page from a title and description through GH_HtmlFormatter.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim formatter As New HTML.GH_HtmlFormatter(Me)
      formatter.Title = "Boolean switch"
      formatter.Description = "A switch is a special interface object that allows for quick setting of individual Boolean values. You can toggle a Switch through the Menu, or by double-clicking it. Note that switches only have output grips. <BR> <BR>" & Environment.NewLine & _
                    "Switches appear automatically in the Grasshopper Panel."
      formatter.ContactURI = "support@vendor.example"

      Return formatter.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' A separator comes first, then two items. The last argument is the current value for "True"
    ''' and its negation for "False", so exactly one of the two items gets it.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      Menu_AppendSeparator(menu)
      Menu_AppendItem(menu, "True", AddressOf Menu_TrueClicked, True, SwitchValue)
      Menu_AppendItem(menu, "False", AddressOf Menu_FalseClicked, True, Not SwitchValue)
    End Sub

    Protected Sub Menu_TrueClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Choosing the value that is already set returns early, so no undo step or recompute
      ' happens. Otherwise undo is recorded before the value changes.
      If (SwitchValue = True) Then Exit Sub

      RecordUndoEvent("Switch Toggle")
      SwitchValue = True
      Attributes.ExpireLayout()
      ExpireSolution(True)
    End Sub
    Protected Sub Menu_FalseClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' This is the mirror of Menu_TrueClicked: it returns early when the value is already False.
      If (SwitchValue = False) Then Exit Sub

      RecordUndoEvent("Switch Toggle")
      SwitchValue = False
      Attributes.ExpireLayout()
      ExpireSolution(True)
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BooleanToggle_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{AD483F40-DC72-40dc-844D-C9E462C7D19F}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The switch's own key is written before the base data, and Read restores it in the same
      ' order.
      writer.SetBoolean("SwitchValue", SwitchValue)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      SwitchValue = reader.GetBoolean("SwitchValue")

      Return MyBase.Read(reader)
    End Function

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' Produces the text that LoadState accepts back.
      If m_switch.Value Then
        Return "True"
      Else
        Return "False"
      End If
    End Function

    Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
      ' The match is case-insensitive, so "true" and "TRUE" both give True. Any other text, such
      ' as "yes" or "1", gives False.
      If state.Equals("TRUE", StringComparison.OrdinalIgnoreCase) Then
        m_switch.Value = True
      Else
        m_switch.Value = False
      End If

      ' The solution is expired with False rather than True, unlike the menu and double-click
      ' paths.
      ExpireSolution(False)
    End Sub
  End Class

End Namespace
