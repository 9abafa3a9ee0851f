' Provides a numeric input parameter drawn as a rotary knob; it holds a Decimal value with bounds,
' a per-turn range, a decimal count and a display format, and emits that value as one number. The
' attributes class turns dial drags into Value changes, calls RepairValue to round and clamp, then
' expires the solution, and it draws the dial at the angle given by Angle. Settings change through
' a modal dialog and are saved in a DialData chunk, while the state string holds only the value.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Utility
Imports Rhino
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Public Class GH_DialKnob
    Inherits GH_Param(Of GH_Number)
    Implements IGH_StateAwareObject

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Control Knob", "Knob", "A radial dial knob for settings numbers", "Params", "Input"))
      Me.Value = 0.25D
    End Sub
#End Region

#Region "GH_Object_Customization"
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_DialKnobAttributes(Me)
    End Sub
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_DialKnob_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{BCAC2747-348B-4edd-AE1F-77A782CEBBDD}")
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Replaces any existing data with one GH_Number holding Value on path {0}; Value is emitted as
    ''' last set, with no rounding or clamping here.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Clear()
      m_data.Append(New GH_Number(Me.Value), New GH_Path(0))
    End Sub

#Region "Properties"
#Region "StoredValues"
    ''' <summary>
    ''' Defaults: bounds 0 to 10, one full dial turn per 1.0 unit of value, 2 decimals, clamping on,
    ''' and a format that shows the number unchanged.
    ''' </summary>
    Private m_minimum As Decimal = 0
    Private m_maximum As Decimal = 10
    Private m_range As Decimal = 1
    Private m_value As Decimal = 0.25
    Private m_decimals As Integer = 2
    Private m_limit As Boolean = True
    Private m_display As String = "{0}"
#End Region

    Public Property Minimum() As Decimal
      Get
        Return m_minimum
      End Get
      Set(ByVal value As Decimal)
        m_minimum = value
      End Set
    End Property
    Public Property Maximum() As Decimal
      Get
        Return m_maximum
      End Get
      Set(ByVal value As Decimal)
        m_maximum = value
      End Set
    End Property
    Public Property Value() As Decimal
      Get
        Return m_value
      End Get
      Set(ByVal value As Decimal)
        m_value = value
      End Set
    End Property
    Public Property Range() As Decimal
      Get
        Return m_range
      End Get
      Set(ByVal value As Decimal)
        m_range = value
      End Set
    End Property
    Public Property Decimals() As Integer
      Get
        Return m_decimals
      End Get
      Set(ByVal value As Integer)
        ' Clamped into 0..6, so 9 becomes 6 and -1 becomes 0; DrawValue builds one zero per
        ' decimal from this.
        m_decimals = Math.Min(Math.Max(value, 0), 6)
      End Set
    End Property
    Public Property Limit() As Boolean
      Get
        Return m_limit
      End Get
      Set(ByVal value As Boolean)
        m_limit = value
      End Set
    End Property
    Public Property DisplayFormat() As String
      Get
        Return m_display
      End Get
      Set(ByVal value As String)
        If (String.IsNullOrEmpty(value)) Then value = "{0}"
        m_display = value
      End Set
    End Property
#End Region

#Region "Methods"
    Public Function Angle() As Double
      ' A zero Range would divide by zero below, so the dial rests at its starting angle instead.
      If (Me.Range = 0.0) Then Return 0

      ' Only the fractional part of Value/Range is kept and mapped onto one revolution: Value 0.25
      ' with Range 1 gives π/2, and Value -0.25 gives 0.75 after Floor(-0.25) = -1, hence 1.5π.
      Dim val As Double = Me.Value / Me.Range
      val -= Math.Floor(val)
      val = val * 2 * Math.PI
      Return val
    End Function
    Public Sub RepairValue()
      ' Math.Round on Decimal rounds midpoints to even, so 2.345 with 2 decimals becomes 2.34.
      Me.Value = Math.Round(Me.Value, Me.Decimals)

      ' Minimum is applied before Maximum, so when Minimum exceeds Maximum the result is Maximum:
      ' min 5, max 3 and value 4 give 5, then 3. Bounds at the Decimal extremes are skipped, and
      ' each bound is rounded to Decimals places first.
      If (Me.Limit) Then
        If (Me.Minimum > Decimal.MinValue) Then Me.Value = Math.Max(Me.Value, Math.Round(Minimum, Decimals))
        If (Me.Maximum < Decimal.MaxValue) Then Me.Value = Math.Min(Me.Value, Math.Round(Maximum, Decimals))
      End If
    End Sub
#End Region

#Region "Context Menu"
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Edit…", AddressOf Menu_EditClicked)
      item.Font = GH_FontServer.NewFont(item.Font, System.Drawing.FontStyle.Bold)
    End Sub
    Private Sub Menu_EditClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      DisplaySettingsWindow()
    End Sub
#End Region

#Region "Special Functions"
    ''' <summary>
    ''' Copies every setting into a modal dialog centred on the cursor; cancelling, or confirming
    ''' without edits, leaves the knob untouched.
    ''' </summary>
    Public Sub DisplaySettingsWindow()
      Using form As New GH_ControlKnobOptionsForm()
        form.KnobName = Me.NickName
        form.DisplayFormat = Me.DisplayFormat
        form.LimitValue = Me.Limit
        form.MinimumValue = Me.Minimum
        form.MaximumValue = Me.Maximum
        form.Range = Me.Range
        form.Value = Me.Value
        form.Decimals = Me.Decimals

        GH_WindowsFormUtil.CenterFormOnCursor(form, True)

        If (form.ShowDialog(Instances.DocumentEditor) = DialogResult.OK) Then
          If (Not form.Modified) Then Exit Sub

          ' The undo record is made before any property is overwritten; the assignments go through
          ' the setters, so Decimals is clamped and an empty format replaced.
          Me.RecordUndoEvent("Knob Settings")
          Me.NickName = form.KnobName
          Me.DisplayFormat = form.DisplayFormat
          Me.Limit = form.LimitValue
          Me.Minimum = form.MinimumValue
          Me.Maximum = form.MaximumValue
          Me.Range = form.Range
          Me.Value = form.Value
          Me.Decimals = form.Decimals
          Me.ExpireSolution(True)
        End If
      End Using
    End Sub
#End Region

#Region "IO"
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      Return m_value.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
      Try
        ' If parsing throws, m_value is not assigned and the exception is swallowed, so the knob
        ' keeps its current value; a parsed value is rounded and clamped against the present
        ' settings.
        m_value = Decimal.Parse(state, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
        RepairValue()
      Catch ex As Exception
      End Try
    End Sub
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Dim gh_writer As GH_IWriter = writer.CreateChunk("DialData")
      gh_writer.SetDecimal("Minimum", Me.Minimum)
      gh_writer.SetDecimal("Maximum", Me.Maximum)
      gh_writer.SetDecimal("Range", Me.Range)
      gh_writer.SetDecimal("Value", Me.Value)
      gh_writer.SetBoolean("Limit", Me.Limit)
      gh_writer.SetInt32("Decimals", Me.Decimals)

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Defaults are restored first so a file without the DialData chunk falls back to them; Value
      ' falls back to 0 here, not the 0.25 the constructor uses.
      Me.Minimum = 0
      Me.Maximum = 10
      Me.Value = 0
      Me.Range = 1
      Me.Decimals = 2
      Me.Limit = True

      Dim gh_reader As GH_IReader = reader.FindChunk("DialData")
      If (gh_reader IsNot Nothing) Then
        gh_reader.TryGetDecimal("Minimum", m_minimum)
        gh_reader.TryGetDecimal("Maximum", m_maximum)
        gh_reader.TryGetDecimal("Value", m_value)
        gh_reader.TryGetDecimal("Range", m_range)
        gh_reader.TryGetBoolean("Limit", m_limit)
        gh_reader.TryGetInt32("Decimals", m_decimals)
      End If
      ' Rounding and clamping run after every item is read, so the value is checked against the
      ' loaded bounds rather than the defaults.
      RepairValue()

      Return MyBase.Read(reader)
    End Function
#End Region

  End Class
End Namespace
