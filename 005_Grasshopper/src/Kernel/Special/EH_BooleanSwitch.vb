' Holds a single user-set Boolean and outputs it as the parameter's only value. A double-click or
' the True/False menu items change the stored value, then expire the layout and the solution.
' CollectVolatileData_Custom then sends the new value downstream. The value is persisted by
' Write/Read under "SwitchValue" and, as plain text, by SaveState/LoadState.
Imports Grasshopper.GUI
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special

Public Class EH_BooleanSwitch
  Inherits EH_Param(Of EH_Boolean)
  Implements IEH_StateAwareObject

#Region "Constructors"
  Public Sub New()
    MyBase.New(New EH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Special"), False)
  End Sub
  Public Overrides Function CreateStandAloneAttributes() As Boolean
    ' An existing attributes object triggers an assertion but is still replaced.
    If (Not Attributes Is Nothing) Then
      ASSERT(New System.Guid("{B5E1BF1A-797E-4e1b-B11E-5F576DD0D980}"), "Attributes already exist")
    End If
    m_Attributes = New EH_BooleanSwitchAttributes(Me)
    Return True
  End Function

  ''' <summary>
  ''' The one value this switch owns: SwitchValue reads and writes it, and data collection copies it
  ''' out.
  ''' </summary>
  Protected m_SwitchValue As New EH_Boolean(False)
#End Region

#Region "Value Preparation"
  Protected Overrides Sub CollectVolatileData_Custom()
    ' Volatile data is rebuilt each time as one new EH_Boolean built from SwitchValue, so the
    ' stored m_SwitchValue instance is never appended itself.
    m_VolatileData.Clear()
    m_VolatileData.Append(New EH_Boolean(SwitchValue))
  End Sub
  Public Overrides ReadOnly Property Kind(Optional ByVal bForceRecompute As Boolean = False) As EH_ParamKind
    Get
      Return EH_ParamKind.floating
    End Get
  End Property
  Public Overrides ReadOnly Property DataType() As EH_ParamData
    Get
      Return EH_ParamData.local
    End Get
  End Property

#End Region

#Region "Custom interaction"

  Public Overrides Function RespondToMouseDoubleClick(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Select Case e.Button
      Case MouseButtons.Left
        ' Only a left double-click flips the value; all other buttons are ignored.
        m_SwitchValue.Value = Not m_SwitchValue.Value
        Attributes.ExpireLayout()
        ExpireSolution(True)
        Return EH_ObjectResponse.HandledButNoCaptureRequired
      Case Else
        Return EH_ObjectResponse.Ignore
    End Select
  End Function

#End Region

#Region "State"
  Public Property SwitchValue() As Boolean
    Get
      Return m_SwitchValue.Value
    End Get
    Set(ByVal value As Boolean)
      m_SwitchValue.Value = value
    End Set
  End Property
#End Region

#Region "Online Help Support"
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim H As New EH_HtmlFormatter(Me)
    H.Title = "Boolean switch"
    H.Description = "A switch is a special interface object that allows for quick setting of individual Boolean values. You can toggle a Switch through the Menu, or by double-clicking it. Note that switches only have output grips. <BR> <BR>" & ASSERT_Util.lf & _
    "Switches appear automatically in the Grasshopper Panel."
    H.ContactURI = "support@vendor.example"

    Return H.HtmlFormat
  End Function
#End Region

#Region "Misc"
  Public Overrides ReadOnly Property IconCapableUI() As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
    EH_DefinitionObject.Menu_AppendSeparator(iMenu)
    ' The last argument marks the item matching the current value as checked.
    EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "True", AddressOf Menu_TrueClicked, Nothing, Nothing, True, SwitchValue)
    EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "False", AddressOf Menu_FalseClicked, Nothing, Nothing, True, Not SwitchValue)
  End Sub

  Protected Sub Menu_TrueClicked(ByVal sender As Object, ByVal e As EventArgs)
    ' Choosing the value that is already set returns early, so no recompute is triggered.
    If SwitchValue Then Return
    SwitchValue = True
    Attributes.ExpireLayout()
    ExpireSolution(True)
  End Sub
  Protected Sub Menu_FalseClicked(ByVal sender As Object, ByVal e As EventArgs)
    If Not SwitchValue Then Return
    SwitchValue = False
    Attributes.ExpireLayout()
    ExpireSolution(True)
  End Sub

  Public Overrides ReadOnly Property Icon_24x24() As Bitmap
    Get
      Return My.Resources.Default_24x24_BooleanSwitch
    End Get
  End Property
#End Region

#Region "I/O"
  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{AD483F40-DC72-40dc-844D-C9E462C7D19F}")
    End Get
  End Property

  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    writer.SetBoolean("SwitchValue", SwitchValue)
    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' Reads the key that Write stores before the base data, in the same order.
    SwitchValue = reader.GetBoolean("SwitchValue")
    Return MyBase.Read(reader)
  End Function
#End Region

  Public Function SaveState() As String Implements IEH_StateAwareObject.SaveState
    ' Produces "True" or "False", and LoadState accepts either in any letter case.
    If m_SwitchValue.Value = True Then Return "True"
    Return "False"
  End Function
  Public Sub LoadState(ByVal state As String) Implements IEH_StateAwareObject.LoadState
    ' Any text other than "true", in any casing, sets the value to False.
    If state.Equals("TRUE", StringComparison.OrdinalIgnoreCase) = True Then
      m_SwitchValue.Value = True
    Else
      m_SwitchValue.Value = False
    End If
    ' Passes False to ExpireSolution, unlike the interactive handlers, which pass True.
    ExpireSolution(False)
  End Sub

End Class

End Namespace
