' Provides a Boolean input parameter that outputs a stored value instead of reading wires.
' CollectVolatileData_Custom writes m_value as a single item on path {0}. On the canvas the value
' is drawn and toggled by GH_BooleanToggleAttributes. PublishRcpItem supplies a proxy that shows
' the same value as a checkbox in the remote panel and toggles it on click. The value is stored in
' files as "ToggleValue", and SaveState/LoadState turn it into and back from the text "True" or
' "False".
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.RemotePanel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Represents a Boolean Toggle in Grasshopper.
  ''' </summary>
  Public Class GH_BooleanToggle
    Inherits GH_Param(Of GH_Boolean)
    Implements IGH_StateAwareObject, IRcpAwareObject

#Region "Data members"

    Private m_value As Boolean = False

#End Region

#Region "Boilerplate Constructors"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Input"))
    End Sub

#End Region

#Region "Boilerplate UI Methods"

    Public Overrides Sub CreateAttributes()
      MyBase.m_attributes = New GH_BooleanToggleAttributes(Me)
    End Sub

    Public Property Value() As Boolean
      Get
        Return m_value
      End Get
      Set(newValue As Boolean)
        m_value = newValue
      End Set
    End Property

#End Region

#Region "CollectData Methods"

    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Clear()

      ' Clearing first keeps the output to exactly one item, always on path {0} whatever the
      ' previous data was.
      m_data.Append(New GH_Boolean(m_value), New GH_Path(0))
    End Sub

#End Region

#Region "Boilerplate IGH_DataDestination Properties"

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    ''' <summary>
    ''' The bitmap icon for the Boolean Toggle
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BooleanToggle2_24x24
      End Get
    End Property

#End Region

#Region "Boilerplate Source/Recipient Properties"

    Public Overrides ReadOnly Property DataType() As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property

#End Region

#Region "Boilerplate Source Properties"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")
      End Get
    End Property

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Left empty and without calling the base method, so the menu gets no extra items from here.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
    End Sub

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("ToggleValue", Value)

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Value = reader.GetBoolean("ToggleValue")

      Return MyBase.Read(reader)
    End Function

#End Region

#Region "IGH_StateAwareObject"

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      If (m_value) Then
        Return "True"
      Else
        Return "False"
      End If
    End Function

    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      ' Matching ignores case; any text other than "true" clears the toggle.
      If (state.Equals("TRUE", StringComparison.OrdinalIgnoreCase)) Then
        m_value = True
      Else
        m_value = False
      End If

      ' False marks the solution expired without starting a new solve here.
      MyBase.ExpireSolution(False)
    End Sub

#End Region

#Region "IRcpAwareObject"

    Public Function PublishRcpItem() As IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Return New GH_BooleanTogglePublishProxy(Me)
    End Function

    ''' <summary>
    ''' Remote-panel item tied to one toggle: a square check area on the left and the nickname to
    ''' its right.
    ''' </summary>
    Public Class GH_BooleanTogglePublishProxy
      Inherits RcpDocumentObjectItem(Of GH_BooleanToggle)

      Public Sub New(owner As GH_BooleanToggle)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          Return UiAdjust(16)
        End Get
      End Property

      Private ReadOnly Property CheckBounds As Rectangle
        Get
          ' The check area is a square as wide as the client area is high, starting at its left
          ' edge.
          Dim r = ClientBounds
          r.Width = r.Height
          Return r
        End Get
      End Property

      Private ReadOnly Property NameBounds As Rectangle
        Get
          Dim r = ClientBounds
          ' The name area starts after the square plus a gap, and loses the same amount of width,
          ' so it ends where the client area ends.
          r.X += r.Height + UiAdjust(10)
          r.Width -= r.Height + UiAdjust(10)
          Return r
        End Get
      End Property

      Public Overrides Sub Render(G As Graphics)
        ' Anti-aliasing is turned off for crisp rectangle edges and turned back on to HighQuality
        ' before returning.
        G.SmoothingMode = Drawing2D.SmoothingMode.None

        ' The proxy may outlive its toggle; in that case an outline and a "Toggle missing" label
        ' in the error colour are drawn instead.
        If (Owner Is Nothing) Then
          Dim r = CheckBounds
          Dim p As New Pen(ErrorHint, 2.0F)
          Dim b As New SolidBrush(ErrorHint)

          G.DrawRectangle(p, r)
          G.DrawString("Toggle missing", GH_FontServer.StandardBold, b, NameBounds, GH_TextRenderingConstants.NearCenter)

          p.Dispose()
          b.Dispose()

        Else
          Dim b As New SolidBrush(NormalFill)
          G.FillRectangle(b, CheckBounds)
          b.Dispose()

          Dim p As New Pen(NormalEdge, 2.0F)
          G.DrawRectangle(p, CheckBounds)
          p.Dispose()

          If (Owner.Value) Then
            Dim r = CheckBounds
            ' A checked toggle is shown as a filled square inset by the adjusted 2 units inside
            ' the outline.
            r.Inflate(UiAdjust(-2), UiAdjust(-2))
            b = New SolidBrush(NormalEdge)
            G.FillRectangle(b, r)
            b.Dispose()
          End If

          b = New SolidBrush(NormalEdge)
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, b, NameBounds, GH_TextRenderingConstants.NearCenter)
          b.Dispose()
        End If

        G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      End Sub

      Public Overrides Function MouseClick(e As MouseEventArgs) As GH_ObjectResponse
        If (e.Button = MouseButtons.Left) Then
          Dim r = Bounds
          ' A left click anywhere inside the item's bounds, shrunk by one pixel, flips the value
          ' and starts a new solution; other clicks go to the base class.
          r.Inflate(-1, -1)
          If (r.Contains(e.Location)) Then
            If (Owner IsNot Nothing) Then
              Owner.Value = Not Owner.Value
              Owner.ExpireSolution(True)
              Return GH_ObjectResponse.Handled
            End If
          End If
        End If

        Return MyBase.MouseClick(e)
      End Function

      Public Overrides Function MouseDoubleClick(e As MouseEventArgs) As GH_ObjectResponse
        ' A double click is treated like a single click.
        Return MouseClick(e)
      End Function
    End Class

#End Region

  End Class

End Namespace
