' A floating Boolean input parameter whose value lives in the first item of its own data, with a
' remote control panel proxy. The Value getter reads that item, and the setter first seeds
' persistent data when empty, then writes, expires the solution and raises a DataAssignment event.
' Each data collection calls RemoveAllSources. Read accepts "Value" as a Boolean, falling back to
' an integer read. SaveState/LoadState and the proxy's click all go through Value.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports Grasshopper.GUI.Canvas
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace Grasshopper.Kernel.Special

  Public Class GH_BooleanToggle
    Inherits Grasshopper.Kernel.GH_Param(Of GH_Boolean)
    Implements Grasshopper.Kernel.IGH_StateAwareObject
    Implements Grasshopper.GUI.RemotePanel.IRcpAwareObject

#Region "Construction"

    Public Overrides Sub CreateAttributes()
      m_attributes = New Attributes.GH_LinkedParamAttributes(Me)
    End Sub

#End Region

#Region "Initialisation"

    Public Sub New()
      ' The GUID given to the base constructor is the same one ComponentGuid returns.
      MyBase.New("Boolean Toggle", "B", "Represents a Boolean value.", "Params", "Input", New Guid("{2e3b3e4a-8ea5-48c9-9725-1ea96f144912}"))
    End Sub

    Public Property Value As Boolean
      Get
        ' The property is Boolean, so returning Nothing yields False; empty data or a first item
        ' that is not a GH_Boolean therefore reads as False.
        If m_data.IsEmpty Then Return Nothing
        If TypeOf (m_data(0)) Is GH_Boolean Then
          Return DirectCast(m_data(0), GH_Boolean).Value
        Else
          Return Nothing
        End If
      End Get
      Set(ByVal v As Boolean)
        ' Empty data is seeded through SetPersistentData with a default GH_Boolean before the
        ' first item is written.
        If m_data.IsEmpty Then Me.SetPersistentData(New GH_Boolean())
        DirectCast(m_data(0), GH_Boolean).Value = v
        ' The solution is expired before the DataAssignment event is raised.
        ExpireSolution(True)
        OnObjectChanged(GH_ObjectEventType.DataAssignment)
      End Set
    End Property

    Protected Overrides Sub CollectVolatileData_Custom()
      ' Data collection adds nothing here; it only calls RemoveAllSources, so wires plugged into
      ' the toggle do not feed it.
      RemoveAllSources()
    End Sub

#End Region

#Region "Rendering"

    Public Overrides ReadOnly Property Kind As Kernel.GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Boolean_Toggle
      End Get
    End Property

    Public Overrides ReadOnly Property DataType As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

#End Region

#Region "IO"

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("2e3b3e4a-8ea5-48c9-9725-1ea96f144912")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean

      rc = MyBase.Write(writer)
      ' Writing through Value means empty data is stored as False.
      writer.SetBoolean("Value", Value)

      Return rc
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim i As Boolean

      ' When no Boolean "Value" item exists, TryGetInt32 is attempted with a default of 0. A
      ' failed read gives False and any nonzero integer gives True.
      If reader.ItemExists("Value") Then
        ' Sources are removed before the value is assigned, and in both branches the value is set
        ' before the base Read runs.
        RemoveAllSources()
        i = reader.GetBoolean("Value")
        Value = i
        Return MyBase.Read(reader)
      Else
        Dim i32 As Int32 = 0
        reader.TryGetInt32("Value", i32)
        Value = CBool(i32)
        Return MyBase.Read(reader)
      End If

    End Function

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      Return Me.Value.ToString().ToLowerInvariant()
    End Function

    Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
      ' Loading goes through the Value setter, so unlike a plain field write it expires the
      ' solution and raises the change event. " True " loads as True.
      Me.Value = state.Trim().ToLowerInvariant() = "true"
    End Sub

#End Region

#Region "RemoteControl"

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      ' The menu is built by the shared BooleanToggle_Attributes helper.
      BooleanToggle_Attributes.Menu_AppendBooleanToggle(menu, Me)
    End Sub

    Public Function PublishRcpItem() As Grasshopper.GUI.RemotePanel.IRcpItem Implements Grasshopper.GUI.RemotePanel.IRcpAwareObject.PublishRcpItem
      ' Each call creates a fresh proxy bound to this toggle.
      Return New GH_BooleanTogglePublishProxy(Me)
    End Function

    Public Class GH_BooleanTogglePublishProxy
      Inherits GUI.RemotePanel.RcpDocumentObjectItem(Of GH_BooleanToggle)

      Public Sub New(ByVal owner As GH_BooleanToggle)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          Return 26
        End Get
      End Property

      Public Overrides Sub Render(G As System.Drawing.Graphics)
        MyBase.Render(G)

        G.SmoothingMode = SmoothingMode.AntiAlias
        ' The border is inset by 1 on every side of the item's area.
        Dim border As RectangleF = New RectangleF(1, 1, Width - 2, Height - 2)

        Using P As New GraphicsPath()
          P.StartFigure()
          P.AddRectangle(border)
          P.CloseFigure()

          ' Light grey is painted first; for False it is covered with firebrick, so False shows
          ' red, True shows grey, and the outline is firebrick either way.
          Using back As New SolidBrush(Color.LightGray)
            G.FillPath(back, P)
          End Using

          If Vault.Value = False Then
            Using front As New SolidBrush(Color.Firebrick)
              G.FillPath(front, P)
            End Using
          End If

          G.DrawPath(Pens.Firebrick, P)
          G.SmoothingMode = SmoothingMode.None

        End Using

      End Sub

      Public Overrides Function MouseClick(e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse
        ' The Value setter already expires the solution, and ExpireSolution is called once more
        ' before the browse interaction is raised.
        Vault.Value = Not Vault.Value
        Vault.ExpireSolution(True)
        OnInteraction(GetInteraction_BrowseToParamVolatileData())
        Return GH_ObjectResponse.Handled
      End Function

      Public Overrides Function MouseDoubleClick(e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse
        ' A double click raises the browse interaction without changing the value.
        OnInteraction(GetInteraction_BrowseToParamVolatileData())
        Return GH_ObjectResponse.Handled
      End Function

    End Class

#End Region

  End Class
End Namespace
