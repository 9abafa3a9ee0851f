' Holds a number as a fractional position between a minimum and a maximum and outputs it as a
' single value. Offset is mapped linearly onto the Minimum–Maximum span and rounded to Decimals
' places to form Value. CollectVolatileData_Custom publishes that value, and Angle scales it to
' degrees. Write and Read keep the settings in a "DialData" chunk before handing over to the base
' parameter. Drawing is handled by a dedicated attributes object.
Imports System.Drawing
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
    Public Class GH_ControlKnob
        Inherits GH_Param(Of GH_Number)

#Region "Constructors"
        ''' <summary>
        ''' Initializes a new instance of a Control Knob
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Control Knob", "Knob", "A radial dial knob for settings numbers", "Params", "Special"))
            Dim rand As Random = New Random
            ' Each new knob starts at a random fraction in [0, 1), so its Value lands somewhere
            ' from Minimum up to just below Maximum.
            Me.Offset = CType(rand.NextDouble(), Decimal)
        End Sub
        Public Overrides Sub CreateAttributes()
            ' Installs the knob-specific attributes object in m_attributes in place of the default
            ' parameter attributes.
            m_attributes = New GH_ControlKnobAttributes(Me)
        End Sub
#End Region

#Region "Properties"
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_DialKnob_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
#End Region

#Region "Fields"
        Private m_minimum As Decimal = 0
        Private m_maximum As Decimal = 10
        Private m_range As Decimal = 1
        ''' <summary>
        ''' Fraction along the span used by Value; the constructor replaces this default with a
        ''' random number.
        ''' </summary>
        Private m_offset As Decimal = 0.25D
        Private m_decimals As Integer = 2
        Private m_limit As Boolean = True
#End Region

#Region "Core Functions"
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Fixed identity of this object type; changing it would stop previously saved
                ' knobs from matching this class.
                Return New Guid("{BCAC2747-348B-4edd-AE1F-77A782CEBBDD}")
            End Get
        End Property

        ''' <summary>
        ''' Minimum value for the control knob
        ''' </summary>
        Public Property Minimum() As Decimal
            Get
                Return m_minimum
            End Get
            Set(ByVal value As Decimal)
                m_minimum = value
            End Set
        End Property

        ''' <summary>
        ''' Maximum value for the control knob
        ''' </summary>
        Public Property Maximum() As Decimal
            Get
                Return m_maximum
            End Get
            Set(ByVal value As Decimal)
                m_maximum = value
            End Set
        End Property

        ''' <summary>
        ''' Fraction of the span that Value maps to: 0 gives Minimum and 1 gives Maximum. The setter
        ''' accepts any number, so an Offset outside 0–1 yields a Value outside the span.
        ''' </summary>
        Public Property Offset() As Decimal
            Get
                Return m_offset
            End Get
            Set(ByVal value As Decimal)
                m_offset = value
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

        ''' <summary>
        ''' Number of decimal points to use
        ''' </summary>
        Public Property Decimals() As Integer
            Get
                Return m_decimals
            End Get
            Set(ByVal value As Integer)
                ' Keeps the precision within 0–6 places; for example 9 becomes 6 and -2 becomes 0.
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

        Public ReadOnly Property Value() As Decimal
            Get
                ' Interpolates linearly and then rounds with the Decimal overload of Math.Round,
                ' which rounds midpoints to even. With Minimum 0, Maximum 10, Offset 0.25 and
                ' Decimals 2 this gives 2.5. With Maximum 1 and Offset 0.125, the raw 0.125 rounds
                ' to 0.12. If Maximum is below Minimum, Value falls as Offset grows.
                Return Math.Round(Minimum + Offset * (Maximum - Minimum), Decimals)
            End Get
        End Property

        Public ReadOnly Property Angle() As Decimal
            Get
                Dim v As Decimal
                Dim v0 As Decimal = Value
                v = v0 - Math.Floor(v0)
                ' Scales the whole rounded Value by 360; a Value of 2.5 gives 900.
                Return v0 * CType(360, Decimal)
            End Get
        End Property

        Protected Overrides Sub CollectVolatileData_Custom()
            ' Clearing first ensures the output holds exactly one number at path {0}, converted
            ' from Decimal to Double.
            m_data.Clear()
            m_data.Append(New GH_Number(CType(Value, System.Double)), New GH_Path(0))
        End Sub

        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            Dim ch As GH_IWriter
            ' The knob settings go into their own child chunk, so they sit apart from the items
            ' the base class writes afterwards.
            ch = writer.CreateChunk("DialData")
            ch.SetDecimal("Minimum", Minimum)
            ch.SetDecimal("Maximum", Maximum)
            ch.SetDecimal("Offset", Offset)
            ch.SetInt32("Decimals", Decimals)
            ch.SetBoolean("Limit", Limit)
            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' defaults
            Me.Minimum = 0
            Me.Maximum = 10
            Me.Offset = 0D
            Me.Decimals = 1
            Me.Limit = True

            ' read dial data
            Dim ch As GH_IReader
            ch = reader.FindChunk("DialData")
            If (ch IsNot Nothing) Then
                ' TryGet writes straight into the fields, so saved values are taken as stored
                ' without passing through the property setters.
                ch.TryGetDecimal("Minimum", m_minimum)
                ch.TryGetDecimal("Maximum", m_maximum)
                ch.TryGetDecimal("Offset", m_offset)
                ch.TryGetBoolean("Limit", m_limit)
                ch.TryGetInt32("Decimals", m_decimals)
            End If

            Return MyBase.Read(reader)
        End Function
#End Region

    End Class
End Namespace
