Imports System.Windows.Forms

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special
    ''' <summary>
    ''' Publishes one point built from a stored normalized value that is mapped through three
    ''' separate intervals, which also makes the intervals and the mode part of the object's state
    ''' for files and undo.
    ''' </summary>
    Public Class GH_MultiDimensionalSlider
        Inherits GH_Param(Of GH_Point)
        Implements IGH_StateAwareObject


        'Persistent Data
        Private m_value As Point3d = New Point3d(0.5, 0.5, 0.5)
        ''' <summary>
        ''' Only the _2d and _3d modes are handled by this class, and ReadData turns any other
        ''' stored number into _2d.
        ''' </summary>
        Private m_mode As GH_MDSliderMode = GH_MDSliderMode._2d
        ''' <summary>
        ''' With the default 0 to 1 intervals, X, Y and Z equal the raw normalized coordinates.
        ''' </summary>
        Private m_x As Interval = New Interval(0, 1)
        Private m_y As Interval = New Interval(0, 1)
        Private m_z As Interval = New Interval(0, 1)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("MD Slider", "MD Slider", "A multidimensional slider", "Params", "Input"))
        End Sub

        ''' <summary>
        ''' The attributes receive this instance, so the canvas can read and change Value and the
        ''' intervals directly.
        ''' </summary>
        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_MultiDimensionalSliderAttributes(Me)
        End Sub

        ''' <summary>
        ''' Setting the mode only stores it and does not expire the solution, so the output changes
        ''' only after a caller expires it, as DisplaySliderSettings does.
        ''' </summary>
        Public Property SliderMode() As GH_MDSliderMode
            Get
                Return m_mode
            End Get
            Set(ByVal value As GH_MDSliderMode)
                m_mode = value
            End Set
        End Property
        Public Property Value() As Point3d
            Get
                Return m_value
            End Get
            Set(value As Point3d)
                ' Not clamped here. The canvas drag clamps to 0 to 1, but other callers are not
                ' clamped.
                m_value = value
            End Set
        End Property
        ''' <summary>
        ''' The interval setters also do not expire the solution or rescale Value, so the same
        ''' normalized value lands at a new place in the new domain.
        ''' </summary>
        Public Property XInterval() As Interval
            Get
                Return m_x
            End Get
            Set(value As Interval)
                m_x = value
            End Set
        End Property
        Public Property YInterval() As Interval
            Get
                Return m_y
            End Get
            Set(value As Interval)
                m_y = value
            End Set
        End Property
        Public Property ZInterval() As Interval
            Get
                Return m_z
            End Get
            Set(value As Interval)
                m_z = value
            End Set
        End Property

        Public ReadOnly Property X() As Double
            Get
                ' Maps the normalized value into the domain. Interval(10, 20) with value 0.25
                ' gives 12.5.
                Return m_x.ParameterAt(m_value.X)
            End Get
        End Property
        ''' <summary>
        ''' Interval(-1, 3) with a normalized Y of 0.5 gives 1.
        ''' </summary>
        Public ReadOnly Property Y() As Double
            Get
                Return m_y.ParameterAt(m_value.Y)
            End Get
        End Property
        ''' <summary>
        ''' Z is computed in both modes, but CollectVolatileData_Custom uses it only in 3D mode.
        ''' </summary>
        Public ReadOnly Property Z() As Double
            Get
                Return m_z.ParameterAt(m_value.Z)
            End Get
        End Property

        Public Overrides ReadOnly Property Kind() As GH_ParamKind
            Get
                Return GH_ParamKind.floating
            End Get
        End Property


        Public Sub DisplaySliderSettings()

            Dim dlg As New GH_MDSliderDialog
            Grasshopper.GUI.GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
            dlg.LoadSettings(Me)

            ' The dialog works on this instance only through LoadSettings and SaveSettings, so
            ' nothing changes unless OK is pressed.
            If (dlg.ShowDialog(Instances.DocumentEditor) = DialogResult.OK) Then
                ' Autosave and undo are recorded before SaveSettings so undo restores the
                ' pre-dialog settings. Cancel records nothing.
                TriggerAutoSave()
                RecordUndoEvent("Slider Settings")
                dlg.SaveSettings(Me)
                ' The argument True expires the solution and asks for a new one straight away, so
                ' the edited settings reach the output.
                ExpireSolution(True)
            End If
            ' The dialog is disposed after both OK and Cancel.
            dlg.Dispose()

        End Sub

        Protected Overrides Sub CollectVolatileData_Custom()
            ' Clearing first keeps the output to exactly one point per solution rather than adding
            ' to the last result.
            m_data.Clear()
            If Me.SliderMode = GH_MDSliderMode._2d Then
                ' One point on path {0}. In 2D mode Z is always 0 regardless of the stored Z.
                m_data.Append(New GH_Point(New Point3d(X, Y, 0)), New GH_Path(0))
            Else
                ' A value of (0.5, 0.5, 0.5) with all intervals at (0, 10) gives the point (5, 5,
                ' 5).
                m_data.Append(New GH_Point(New Point3d(X, Y, Z)), New GH_Path(0))
            End If
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' The two exposure flags are combined with a bitwise Or, so both apply at once.
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_MDSlider_24x24
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Identifies this object type in saved files, so it must not change.
                Return New Guid("{318DACD7-9073-4ede-B043-A0C132EB77E0}")
            End Get
        End Property

        ''' <summary>
        ''' WriteData is shared by file saving and SaveState, so both store the same five fields.
        ''' The mode is stored as its integer value.
        ''' </summary>
        Private Function WriteData(ByVal writer As GH_IWriter) As Boolean
            ' These keys must match ReadData and existing files.
            writer.SetPoint3D("slider_value", New GH_IO.Types.GH_Point3D(m_value.X, m_value.Y, m_value.Z))
            writer.SetInterval1D("x_domain", New GH_IO.Types.GH_Interval1D(m_x.Min, m_x.Max))
            writer.SetInterval1D("y_domain", New GH_IO.Types.GH_Interval1D(m_y.Min, m_y.Max))
            writer.SetInterval1D("z_domain", New GH_IO.Types.GH_Interval1D(m_z.Min, m_z.Max))
            writer.SetInt32("SliderMode", m_mode)
            Return True
        End Function
        Private Function ReadData(ByVal reader As GH_IReader) As Boolean
            ' The point and the three intervals are read with Get calls rather than TryGet, so
            ' these keys are expected to be present. Only the mode key is optional.
            Dim pt As GH_IO.Types.GH_Point3D = reader.GetPoint3D("slider_value")
            m_value = New Point3d(pt.x, pt.y, pt.z)
            Dim ix As GH_IO.Types.GH_Interval1D = reader.GetInterval1D("x_domain")
            m_x = New Interval(ix.a, ix.b)
            Dim iy As GH_IO.Types.GH_Interval1D = reader.GetInterval1D("y_domain")
            m_y = New Interval(iy.a, iy.b)
            Dim iz As GH_IO.Types.GH_Interval1D = reader.GetInterval1D("z_domain")
            m_z = New Interval(iz.a, iz.b)

            ' A missing SliderMode key leaves 0, and any value other than _3d loads as 2D.
            Dim app As Int32 = 0
            reader.TryGetInt32("SliderMode", app)

            ' The integer is compared against the enum value and is not cast back directly, so an
            ' unknown number cannot become the mode.
            If app = GH_MDSliderMode._3d Then
                m_mode = GH_MDSliderMode._3d
            Else
                m_mode = GH_MDSliderMode._2d
            End If

            Return True
        End Function

        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            WriteData(writer)
            ' The slider fields come first, and then the base class writes its own data to the
            ' same writer.
            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Slider fields are read before the base data.
            ReadData(reader)
            Return MyBase.Read(reader)
        End Function

        ''' <summary>
        ''' The state holds only the slider fields in an XML chunk named "MDSlider". The base
        ''' parameter data is left out, so restoring a state changes only the value, the intervals
        ''' and the mode.
        ''' </summary>
        Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
            Dim chunk As GH_LooseChunk = New GH_LooseChunk("MDSlider")
            WriteData(chunk)
            Return chunk.Serialize_Xml
        End Function
        Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
            ' Errors are swallowed. Fields read before a failure keep their new values and the
            ' rest keep their old ones.
            Try
                Dim chunk As GH_LooseChunk = New GH_LooseChunk("MDSlider")
                ' The chunk name matches the one used in SaveState.
                chunk.Deserialize_Xml(state)
                ' LoadState does not expire the solution, so the restored settings reach the
                ' output only when something else triggers a new solution.
                ReadData(chunk)
            Catch ex As Exception

            End Try
        End Sub

    End Class
End Namespace
