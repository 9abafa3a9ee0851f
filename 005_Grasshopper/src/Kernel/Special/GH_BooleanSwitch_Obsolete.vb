' Provides a hidden, obsolete Boolean input parameter whose value is set by the user rather than
' taken from wires. The value lives in m_switch. On every collection, CollectVolatileData_Custom
' replaces the parameter's data with a single new GH_Boolean copying it. It can be changed by
' double-clicking the canvas box or through True/False menu items; both paths record undo,
' relayout and start a new solution. The value is also saved in files under "SwitchValue" and
' round-trips through SaveState/LoadState as the text "True" or "False".
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Boolean switch parameter.
  ''' </summary>
  Public Class GH_BooleanSwitch_Obsolete
    Inherits GH_Param(Of GH_Boolean)
    Implements IGH_StateAwareObject

#Region "Data members"

    Private m_switch As GH_Boolean = New GH_Boolean(False)

#End Region

#Region "Constructors"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Input"))
    End Sub

#End Region

#Region "UI methods"

    Public Overrides Sub CreateAttributes()
      MyBase.m_attributes = New GH_BooleanSwitchAttributesObsolete(Me)
    End Sub

    ''' <summary>
    ''' The data is cleared first so that exactly one item, the current switch value, is output.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Clear()

      m_data.Append(New GH_Boolean(SwitchValue))
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    ''' <summary>
    ''' Local data type: the output comes from the stored value, not from incoming connections.
    ''' </summary>
    Public Overrides ReadOnly Property DataType() As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property

    Public Property SwitchValue() As Boolean
      Get
        Return m_switch.Value
      End Get
      Set(value As Boolean)
        m_switch.Value = value
      End Set
    End Property

#End Region

#Region "Boilerplate IO Methods"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me)
      Help.Title = "Boolean switch"
      Help.Description = "A switch is a special interface object that allows for quick setting of individual Boolean values. " _
                        & "You can toggle a Switch through the Menu, or by double-clicking it. Note that switches only have " _
                        & "output grips. <BR> <BR>" & Environment.NewLine & _
                        "Switches appear automatically in the Grasshopper Panel."
      Help.ContactURI = "https://forum.example/"

      Return Help.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property


    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      ' The last argument ticks whichever item matches the current value.
      GH_DocumentObject.Menu_AppendItem(menu, "True", AddressOf Menu_TrueClicked, True, SwitchValue)
      GH_DocumentObject.Menu_AppendItem(menu, "False", AddressOf Menu_FalseClicked, True, Not SwitchValue)
    End Sub

    Protected Overloads Sub Menu_TrueClicked(sender As Object, e As EventArgs)
      ' Choosing the value already set returns early, so no undo record or re-solve happens.
      If (SwitchValue) Then Return
      Me.RecordUndoEvent("Switch Toggle")
      SwitchValue = True
      MyBase.Attributes.ExpireLayout()
      MyBase.ExpireSolution(True)
    End Sub
    Protected Overloads Sub Menu_FalseClicked(sender As Object, e As EventArgs)
      If (Not SwitchValue) Then Return
      RecordUndoEvent("Switch Toggle")
      SwitchValue = False
      MyBase.Attributes.ExpireLayout()
      MyBase.ExpireSolution(True)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BooleanToggle2_24x24
      End Get
    End Property


    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{AD483F40-DC72-40dc-844D-C9E462C7D19F}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("SwitchValue", SwitchValue)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Sets the switch before the base class reads the rest of the object.
      SwitchValue = reader.GetBoolean("SwitchValue")
      Return MyBase.Read(reader)
    End Function

#End Region

#Region "IGH_StateAwareObject"


    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      If (m_switch.Value) Then
        Return "True"
      Else
        Return "False"
      End If
    End Function

    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      ' Matching ignores case, so "true" and "TRUE" both give True; any other text, including
      ' Nothing-free strings such as "yes", gives False.
      If (state.Equals("TRUE", StringComparison.OrdinalIgnoreCase)) Then
        m_switch.Value = True
      Else
        m_switch.Value = False
      End If

      ' Passing False marks the solution expired without starting a new one from here.
      MyBase.ExpireSolution(False)
    End Sub

#End Region

  End Class

End Namespace
