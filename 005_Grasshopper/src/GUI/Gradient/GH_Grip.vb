Imports GH_IO
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Gradient
  ''' <summary>
  ''' Grip is a gradient end-point.
  ''' A gradient requires at least two grips to be valid.
  ''' </summary>
  Public Class GH_Grip
    Implements IComparable(Of GH_Grip), GH_ISerializable

    ''' <summary>
    ''' Identity of the grip. It breaks ordering ties in CompareTo and is saved and restored by
    ''' Write and Read.
    ''' </summary>
    Private m_gripId As Guid

#Region "properties"

    ''' <summary>
    ''' Represents true if the grip is selected.
    ''' </summary>
    Private m_selected As Boolean
    ''' <summary>
    ''' Represents the position of the grip, on the range [0.0 .. +1.0]
    ''' </summary>
    Private m_parameter As Double
    ''' <summary>
    ''' Represents the color of the grip left of the grip position, aka the colour of the grip itself.
    ''' </summary>
    Private m_colour0 As Color
    ''' <summary>
    ''' Represents the color of the grip right of the grip position.
    ''' In a continous grip, the left and right colour are equal.
    ''' In a discontinous grip, the left and right colour are different.
    ''' </summary>
    Private m_colour1 As Color

#End Region

#Region "constructors"

    ''' <summary>
    ''' Creates a new grip with default values.
    ''' </summary>
    Public Sub New()
      m_gripId = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' Creates a new continuous grip.
    ''' </summary>
    ''' <param name="parameter">Initial position of the grip.</param>
    ''' <param name="colour">Initial colour of the grip.</param>
    Public Sub New(parameter As Double, colour As Color)
      ' A continuous grip uses the same colour on both sides of its position.
      Me.New(parameter, colour, colour)
    End Sub

    ''' <summary>
    ''' Creates a new grip.
    ''' </summary>
    ''' <param name="parameter">Initial position of the grip.</param>
    ''' <param name="colourLeft">Initial colour of the grip.</param>
    ''' <param name="colourRight">Initial colour of the grip to the right of the grip position.</param>
    Public Sub New(parameter As Double, colourLeft As Color, colourRight As Color)
      Me.New()
      m_gripId = Guid.NewGuid()
      m_parameter = parameter
      m_colour0 = colourLeft
      m_colour1 = colourRight
    End Sub

    ''' <summary>
    ''' Duplicates a grip.
    ''' </summary>
    ''' <param name="other">Grip to duplicate.</param>
    Public Sub New(other As GH_Grip)
      If other Is Nothing Then Throw New ArgumentNullException("other")

      ' The copy keeps the same id, so at an equal parameter CompareTo returns 0 for copy and
      ' original. Call MutateId when the copy needs its own identity.
      m_gripId = other.m_gripId
      m_selected = other.m_selected
      m_parameter = other.m_parameter
      m_colour0 = other.m_colour0
      m_colour1 = other.m_colour1
    End Sub

#End Region

#Region "interfaces"

    ''' <summary>
    ''' Compares this instance to other. Only the grip parameters are 
    ''' compared. This means the return value is not sufficient to
    ''' determine that two grips are equivalent.
    ''' </summary>
    ''' <param name="other">Other instance.</param>
    ''' <returns>The default return values as documented for the
    ''' <see cref="IComparable(Of T).CompareTo"/> interface.</returns>
    Public Function CompareTo(other As GH_Grip) As Integer Implements IComparable(Of GH_Grip).CompareTo
      ' Requires other to be non-null. Grips are ordered by parameter first.
      Dim rc As Integer = m_parameter.CompareTo(other.m_parameter)

      ' Equal parameters fall back to the id, so two distinct grips at the same position still get
      ' a stable, non-zero order when sorted.
      If rc = 0 Then rc = GripId.CompareTo(other.GripId)

      Return rc
    End Function

#End Region

#Region "methods"

    ''' <summary>
    ''' Gets the unique identifier of this grip.
    ''' </summary>
    Public ReadOnly Property GripId As Guid
      Get
        Return m_gripId
      End Get
    End Property

    ''' <summary>
    ''' Changes the ID of this grip.
    ''' </summary>
    Public Sub MutateId()
      m_gripId = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' Check if a grip is valid.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
      Get
        ' Only an empty id or a NaN parameter is rejected. Parameters outside [0.0 .. +1.0] or
        ' infinite still count as valid.
        If m_gripId = Guid.Empty Then Return False
        If Double.IsNaN(m_parameter) Then Return False
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the selection status of this Grip.
    ''' </summary>
    Public Property Selected As Boolean
      Get
        Return m_selected
      End Get
      Set(value As Boolean)
        m_selected = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the interpolation parameter of this grip.
    ''' </summary>
    Public Property Parameter As Double
      Get
        Return m_parameter
      End Get
      Set(value As Double)
        ' The value is stored as given and is not clipped to [0.0 .. +1.0].
        m_parameter = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the color of the grip on the left of the grip-point.
    ''' In a continuous grip, both left and right colors are identical.
    ''' </summary>
    Public Property ColourLeft As Color
      Get
        Return m_colour0
      End Get
      Set(value As Color)
        m_colour0 = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the color of the grip on the right of the grip-point.
    ''' In a continuous grip, both left and right colors are identical.
    ''' </summary>
    Public Property ColourRight As Color
      Get
        Return m_colour1
      End Get
      Set(value As Color)
        m_colour1 = value
      End Set
    End Property

    ''' <summary>
    ''' Gets the type of grip.
    ''' </summary>
    Public ReadOnly Property [Type] As GH_GripType
      Get
        ' System.Drawing colour equality also compares name and state. A named colour and an
        ' identical unnamed ARGB colour therefore make the grip Discontinuous.
        If m_colour0 = m_colour1 Then Return GH_GripType.Continuous
        Return GH_GripType.Discontinuous
      End Get
    End Property


    ''' <summary>
    ''' Writes this Grip to a Grasshopper IO Chunk.
    ''' </summary>
    Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_ISerializable.Write
      writer.SetGuid("Id", Me.GripId)
      writer.SetDouble("Factor", Me.Parameter)
      ' Both colours share the "Colour" key, told apart by index 0 (left) and 1 (right).
      writer.SetDrawingColor("Colour", 0, m_colour0)
      writer.SetDrawingColor("Colour", 1, m_colour1)
      Return True
    End Function

    ''' <summary>
    ''' Reads this grip from a Grasshopper IO chunk.
    ''' </summary>
    Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_ISerializable.Read
      ' Defaults are set first, so any item missing from the chunk leaves a defined value. This
      ' includes a fresh id when no "Id" is stored.
      Me.MutateId()
      Me.Selected = False
      Me.m_parameter = 0.0
      Me.m_colour0 = Color.White
      Me.m_colour1 = Color.White

      ' The older "factor"/"color" keys are tried first. The current keys are read afterwards, so
      ' they win when both are present.
      reader.TryGetDouble("factor", Me.m_parameter)
      reader.TryGetDrawingColor("color", 0, Me.m_colour0)
      reader.TryGetDrawingColor("color", 1, Me.m_colour1)

      reader.TryGetDouble("Factor", Me.m_parameter)
      reader.TryGetDrawingColor("Colour", 0, Me.m_colour0)
      reader.TryGetDrawingColor("Colour", 1, Me.m_colour1)

      If reader.ItemExists("Id") Then
        ' The stored id replaces the fresh one only when present. Otherwise each load yields a new
        ' identity.
        Me.m_gripId = reader.GetGuid("Id")
      End If

      Return True
    End Function

#End Region

#Region "static constructors"

    ''' <summary>
    ''' Clips an integer value on the range [0 .. 255]
    ''' </summary>
    ''' <param name="v">Value to clip</param>
    ''' <returns>Clipped value on the range [0 .. 255]</returns>
    Private Shared Function Clip255(v As Integer) As Integer
      If v < 0 Then Return 0
      If v > 255 Then Return 255
      Return v
    End Function

    ''' <summary>
    ''' Clips a double precision value on the range [0.0 .. 255.0] and then casts it to an integer.
    ''' </summary>
    ''' <param name="v">Value to clip</param>
    ''' <returns>Clipped value on the range [0 .. 255]</returns>
    Private Shared Function Clip255(v As Double) As Integer
      ' NaN passes neither test and reaches Convert.ToInt32, which throws OverflowException for
      ' NaN.
      If v <= 0.0 Then Return 0
      If v >= 255.0 Then Return 255
      ' Convert.ToInt32 rounds to the nearest integer with ties to even: 127.5 gives 128 and 126.5
      ' gives 126.
      Return System.Convert.ToInt32(v)
    End Function

    ''' <summary>
    ''' Clips a double precision parameter value on the range [0.0 .. +1.0]
    ''' </summary>
    ''' <param name="v">Parameter to clip</param>
    ''' <returns>Clipped parameter on the range [0.0 ... +1.0]</returns>
    Private Shared Function Clip1(v As Double) As Double
      If v < 0.0 Then Return 0.0
      If v > 1.0 Then Return 1.0
      Return v
    End Function

    ''' <summary>
    ''' Creates an opaque colour (alpha channel set to 255) from 8-bit values
    ''' for red, green and blue.
    ''' </summary>
    ''' <param name="R">Red parameter. Will be clipped to [0..255].</param>
    ''' <param name="G">Green parameter. Will be clipped to [0..255].</param>
    ''' <param name="B">Blue parameter. Will be clipped to [0..255].</param>
    ''' <returns>An opaque <see cref="Color"/> instance.</returns>
    Private Shared Function RGB(R As Integer, G As Integer, B As Integer) As Color
      ' The three-channel FromArgb overload sets alpha to 255.
      Return Color.FromArgb(Clip255(R), Clip255(G), Clip255(B))
    End Function

    ''' <summary>
    ''' Creates a colour instance from 8-bit values for all four channels.
    ''' </summary>
    ''' <param name="A">Alpha parameter. Will be clipped to [0..255].</param>
    ''' <param name="R">Red parameter. Will be clipped to [0..255].</param>
    ''' <param name="G">Green parameter. Will be clipped to [0..255].</param>
    ''' <param name="B">Blue parameter. Will be clipped to [0..255].</param>
    ''' <returns>A <see cref="Color"/> instance.</returns>
    Private Shared Function ARGB(A As Integer, R As Integer, G As Integer, B As Integer) As Color
      Return Color.FromArgb(Clip255(A), Clip255(R), Clip255(G), Clip255(B))
    End Function

    ''' <summary>
    ''' Creates an opaque colour (alpha channel is set to 255) from double precision values
    ''' for red, green and blue. The double values are clipped to the range [0.0 .. 255.0]
    ''' and then converted to integer.
    ''' </summary>
    ''' <param name="R">Red parameter. Will be clipped to [0.0 .. 255.0].</param>
    ''' <param name="G">Green parameter. Will be clipped to [0.0 .. 255.0].</param>
    ''' <param name="B">Blue parameter. Will be clipped to [0.0 .. 255.0].</param>
    ''' <returns>An opaque <see cref="Color"/> instance.</returns>
    Private Shared Function RGB(R As Double, G As Double, B As Double) As Color
      Return Color.FromArgb(Clip255(R), Clip255(G), Clip255(B))
    End Function

    ''' <summary>
    ''' Creates a colour instance from double precision values for all channels.
    ''' The double values are first clipped to the range [0.0 .. 255.0] and then
    ''' converted to integer.
    ''' </summary>
    ''' <param name="A">Alpha parameter. Will be clipped to [0.0 .. 255.0].</param>
    ''' <param name="R">Red parameter. Will be clipped to [0.0 .. 255.0].</param>
    ''' <param name="G">Green parameter. Will be clipped to [0.0 .. 255.0].</param>
    ''' <param name="B">Blue parameter. Will be clipped to [0.0 .. 255.0].</param>
    ''' <returns>A <see cref="Color"/> instance.</returns>
    Private Shared Function ARGB(A As Double, R As Double, G As Double, B As Double) As Color
      Return Color.FromArgb(Clip255(A), Clip255(R), Clip255(G), Clip255(B))
    End Function

    ''' <summary>
    ''' Interpolates between colours A and B using a linear blending operation.
    ''' </summary>
    ''' <param name="A">The first colour to interpolate.</param>
    ''' <param name="B">The second colour to interpolate.</param>
    ''' <param name="t">Interpolation parameter in the range [0.0 .. +1.0].</param>
    ''' <returns>A linear interpolation between colours A and B using the
    ''' specified interpolation parameter.</returns>
    Public Shared Function Blend(A As Color, B As Color, t As Double) As Color
      ' Each channel is widened to Integer before subtracting, so B < A gives a negative
      ' difference instead of byte wrap-around. Example: A.R = 0, B.R = 255, t = 0.5 gives 127.5,
      ' which rounds to 128. t is not clipped. Values outside [0.0 .. +1.0] extrapolate and the
      ' channels then clamp, e.g. 100 to 200 at t = 2 gives 300, stored as 255.
      Return GH_Grip.ARGB(
          Convert.ToInt32(A.A) + t * (Convert.ToInt32(B.A) - A.A),
          Convert.ToInt32(A.R) + t * (Convert.ToInt32(B.R) - A.R),
          Convert.ToInt32(A.G) + t * (Convert.ToInt32(B.G) - A.G),
          Convert.ToInt32(A.B) + t * (Convert.ToInt32(B.B) - A.B))
    End Function

#End Region
  End Class
End Namespace
