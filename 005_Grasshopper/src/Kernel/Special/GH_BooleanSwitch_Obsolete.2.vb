' A hidden, floating Boolean parameter whose single output value lives in m_switchValue. The two
' menu items set the value, record undo, raise a Sources change and expire the solution. Data
' collection replaces the parameter's data with that one value. Write/Read and SaveState/LoadState
' persist it as a Boolean and as lower-case text.
Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Represents a Boolean switching object, by default called 'Switch'.
  ''' This object is obsolete and hidden. Please do not use it in the future.
  ''' </summary>
  Public Class GH_BooleanSwitch_Obsolete
    Inherits Grasshopper.Kernel.GH_Param(Of Types.GH_Boolean)
    Implements IGH_StateAwareObject

#Region " Construction "

    Public Overrides Sub CreateAttributes()
      ' Linked parameter attributes draw it from the owner's bounds with no grips.
      m_attributes = New Attributes.GH_LinkedParamAttributes(Me)
    End Sub

#End Region

#Region " Initialisation "

    Public Sub New()
      MyBase.New("Boolean", "B", "Represents a boolean value.", "Params", "Primitive", Guid.Empty)
    End Sub
    Protected Overrides Sub CollectVolatileData_Custom()
      ' The data is cleared and a single value appended, so the output holds exactly one Boolean
      ' whatever was there before.
      m_data.Clear()

      m_data.Append(New Types.GH_Boolean(m_switchValue))

    End Sub

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property DataType() As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property

    Private m_switchValue As Boolean = False
    ''' <summary>
    ''' The setter only calls ExpirePreview, whereas the menu handlers also record undo, raise a
    ''' Sources change and call ExpireSolution.
    ''' </summary>
    Public Property SwitchValue() As Boolean
      Get
        Return (m_switchValue)
      End Get
      Set(ByVal value As Boolean)
        m_switchValue = value
        ExpirePreview(True)
      End Set
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p><strong>Note</strong> that this object is obsolete. Please do not use it in your definitions anymore.</p>"
    End Function

#End Region

#Region " Menu "

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      ' The check mark goes on whichever item matches the current value.
      GH_DocumentObject.Menu_AppendItem(menu, "True", AddressOf Menu_TrueClicked, True, m_switchValue).ToolTipText = "Set switch value to true"
      GH_DocumentObject.Menu_AppendItem(menu, "False", AddressOf Menu_FalseClicked, True, Not m_switchValue).ToolTipText = "Set switch value to false"

    End Sub
    Protected Sub Menu_TrueClicked(ByVal sender As Object, ByVal e As EventArgs)

      ' Undo is recorded before the value changes, so undoing restores the previous state. The
      ' change event is raised before the solution expires.
      RecordUndoEvent("Set: Truth value")
      m_switchValue = True

      OnObjectChanged(GH_ObjectEventType.Sources)
      ExpireSolution(True)
    End Sub
    Protected Sub Menu_FalseClicked(ByVal sender As Object, ByVal e As EventArgs)

      RecordUndoEvent("Set: False value")
      m_switchValue = False

      OnObjectChanged(GH_ObjectEventType.Sources)
      ExpireSolution(True)
    End Sub

#End Region

#Region " Rendering "

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps the object off the component tabs.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Boolean_Switch
      End Get
    End Property

#End Region

#Region " IO "

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{b97bd44a-f05e-4746-97ad-9b0dd594d41c}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean

      rc = MyBase.Write(writer)
      ' Read retrieves this "SwitchValue" key before delegating to the base read.
      writer.SetBoolean("SwitchValue", m_switchValue)

      Return rc
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

      m_switchValue = reader.GetBoolean("SwitchValue")

      Return MyBase.Read(reader)
    End Function

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' Produces "true" or "false", the form LoadState accepts.
      Return m_switchValue.ToString().ToLowerInvariant()
    End Function

    Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
      ' The text is trimmed and compared ignoring case, so " TRUE " gives True and any other text,
      ' including empty, gives False. No expiry is triggered here.
      m_switchValue = state.Trim().ToLowerInvariant() = "true"

    End Sub

#End Region

  End Class
End Namespace
