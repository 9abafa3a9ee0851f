Imports Rhino.Geometry
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Types
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports System.ComponentModel
Imports Grasshopper.Kernel.Types.Transforms
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents a colour in Grasshopper
''' </summary>
Partial Public Class GH_Colour
  Inherits GH_Goo(Of Color)
  Implements IGH_QuickCast
  Implements IGH_ItemDescription

  Private Class GH_Proxy
    Inherits GH_GooProxy(Of GH_Colour)

    Public Sub New(item As GH_Colour)
      MyBase.New(item)
    End Sub

    Public Overrides ReadOnly Property IsParsable As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function FromString(input As String) As Boolean
      Dim col As Color = Nothing

      If GH_Convert.ToColour_Secondary(input, col) Then
        ' Partial transparency is dropped: e.g. a parsed alpha of 128 becomes 255. Alpha 0 (fully
        ' transparent) and 255 are kept as parsed.
        If (col.A > 0) Then If (col.A < Byte.MaxValue) Then col = Color.FromArgb(col.R, col.G, col.B)
        m_item.Value = col
        Return True
      End If

      Return False
    End Function


#Region "properties"

    <Category("Colour"),
     Description("The integer representation of this colour"),
     DisplayName("Integer")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property ARGB_Integer As Integer
      Get
        ' The packed value is signed, so opaque colours come out negative, e.g. opaque white is
        ' -1.
        Return m_item.Value.ToArgb()
      End Get
      Set(ByVal Value As Integer)
        ' All 32 bits are used, including alpha, so entering 255 gives blue with alpha 0, not an
        ' opaque colour.
        m_item.Value = Color.FromArgb(Value)
      End Set
    End Property

    <Category("Colour"),
     Description("The colour itself")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property Colour As Color
      Get
        Return m_item.Value
      End Get
      Set(ByVal Value As Color)
        m_item.Value = Value
      End Set
    End Property

    <Category("Channels"),
     Description("The amount of red")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property Red As Integer
      Get
        Return m_item.Value.R
      End Get
      Set(ByVal Value As Integer)
        ' Color.FromArgb throws for a channel outside 0 to 255. RefreshProperties.All makes the
        ' grid re-read the other channel, Colour and Integer rows after each change.
        m_item.Value = Color.FromArgb(m_item.Value.A, Value, m_item.Value.G, m_item.Value.B)
      End Set
    End Property
    <Category("Channels"),
     Description("The amount of green")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property Green As Integer
      Get
        Return m_item.Value.G
      End Get
      Set(ByVal Value As Integer)
        m_item.Value = Color.FromArgb(m_item.Value.A, m_item.Value.R, Value, m_item.Value.B)
      End Set
    End Property
    <Category("Channels"),
     Description("The amount of blue")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property Blue As Integer
      Get
        Return m_item.Value.B
      End Get
      Set(ByVal Value As Integer)
        m_item.Value = Color.FromArgb(m_item.Value.A, m_item.Value.R, m_item.Value.G, Value)
      End Set
    End Property
    <Category("Channels"),
     Description("The amount of transparency")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property Alpha As Integer
      Get
        Return m_item.Value.A
      End Get
      Set(ByVal Value As Integer)
        ' Values outside 0 to 255 throw from Color.FromArgb; the other three channels are kept.
        m_item.Value = Color.FromArgb(Value, m_item.Value.R, m_item.Value.G, m_item.Value.B)
      End Set
    End Property
#End Region
  End Class

#Region "constructor"
  ''' <summary>
  ''' Default constructor
  ''' </summary>
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Duplicating constructor
  ''' </summary>
  ''' <param name="col"></param>
  Public Sub New(col As GH_Colour)
    MyBase.New(col)
  End Sub
  ''' <summary>
  ''' Value constructor
  ''' </summary>
  ''' <param name="col"></param>
  Public Sub New(col As Color)
    MyBase.New(col)
  End Sub
#End Region

#Region "properties"
  ''' <summary>
  ''' Gets the duplicate of this instance. The duplicate shares no memory references with the original.
  ''' </summary>
  Public Overrides Function Duplicate() As IGH_Goo
    ' Color is a value type, so passing m_value already copies it.
    Return New GH_Colour(m_value)
  End Function
  ''' <summary>
  ''' Create a duplicate of the internal geometry in this holder, if any.
  ''' </summary>
  ''' <returns>A Colour if any exists, Nothing otherwise.</returns>
  Public Function DuplicateColour() As GH_Colour
    Return CType(Duplicate(), GH_Colour)
  End Function
  ''' <summary>
  ''' Retrieves the current value carried by this object.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return True
    End Get
  End Property
  Public Overrides ReadOnly Property IsValidWhyNot As String
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Returns a textual representation of the value carried by this container.
  ''' </summary>
  ''' <returns>The string that describes this instance.</returns>
  Public Overrides Function ToString() As String
    Return String.Format("Colour: {0}", m_value.ToString())
  End Function
  ''' <summary>
  ''' Gets a short but descriptive overview of what type of input should be associated with this data.
  ''' </summary>
  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a Color"
    End Get
  End Property
  ''' <summary>
  ''' Gets the full type name of this object instance. Typically this name is based on the class name.
  ''' </summary>
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Colour"
    End Get
  End Property
#End Region

#Region "casting and script input"

  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    If (source Is Nothing) Then Return False

    '--------------------------------------------------
    ' Test for explicit casting
    '--------------------------------------------------

    Dim col As Color
    ' Conversions run from strictest to loosest. The first one to succeed decides the colour.
    If GH_Convert.ToColour(source, col, GH_Conversion.Primary) Then
      m_value = col
      Return True
    End If
    ' Unlike the proxy's FromString, any alpha parsed here is kept as is.
    If GH_Convert.ToColour_Secondary(source, col) Then
      m_value = col
      Return True
    End If

    '--------------------------------------------------
    ' Test for implicit casting
    '--------------------------------------------------


    If GH_Convert.ToColour(source, col, GH_Conversion.Both) Then
      m_value = col
      Return True
    End If
    Return False
  End Function
  ''' <summary>
  ''' Attempt to cast this object to the target type.
  ''' </summary>
  ''' <param name="target">The address of the target object.</param>
  ''' <returns>True on success, False on failure.</returns>
  Public Overrides Function CastTo(Of TQ)(ByRef target As TQ) As Boolean
    If (GetType(TQ).IsAssignableFrom(GetType(GH_Colour))) Then
      target = CType(CType(New GH_Colour(m_value), [Object]), TQ)
      Return True
    End If

    Return False
  End Function
#End Region

#Region "serialisation"
  ''' <summary>
  ''' Serialization support method.
  ''' </summary>
  Public Overrides Function Write(writer As GH_IWriter) As Boolean
    Dim chunk As GH_Chunk = writer.CreateChunk("Color")
    ' All four channels are packed into one integer. A named colour comes back as a plain ARGB
    ' colour, so it no longer reports itself as named.
    chunk.SetInt32("ARGB", m_value.ToArgb())
    Return True
  End Function
  ''' <summary>
  ''' Deserialization support method.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Dim chunk As GH_Chunk = reader.FindChunk("Color")
    m_value = Color.FromArgb(chunk.GetInt32("ARGB"))
    Return True
  End Function
  Private Function GetTypeIcon(size As Size) As Bitmap Implements IGH_ItemDescription.GetTypeIcon
    ' The icon bitmap takes the requested width and height.
    Dim iconRect As New RectangleF(0, 0, size.Width, size.Height)

    Dim icon As New Bitmap(size.Width, size.Height)

    Using grx As Graphics = Graphics.FromImage(icon)
      ' Passing 255 draws the icon opaque whatever the colour's own alpha is.
      Render(grx, iconRect, 255)
    End Using

    Return icon
  End Function

  Private Function Render(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean Implements IGH_ItemDescription.Render
    ' This overload replaces the colour's own alpha with the argument, which must be 0 to 255.
    Dim fillColour As Color = Color.FromArgb(alpha, Value)

    ' Static locals in an instance method are created once per instance and reused on later calls.
    Static backBrush As Brush = GH_Canvas.TransparentBackground
    Static borderPen As Pen = New Pen(Color.FromArgb(128, 128, 128), 1) With {.Alignment = PenAlignment.Inset}

    Using colorBrush As New SolidBrush(fillColour)
      ' Background first and colour on top, so a translucent fill lets the background show
      ' through. The border is drawn last.
      graphics.FillRectangle(backBrush, area)
      graphics.FillRectangle(colorBrush, area)
      ' Rounded to whole pixels to match DrawRectangle's Rectangle overload. Inset alignment keeps
      ' the line inside the area.
      graphics.DrawRectangle(borderPen, Rectangle.Round(area))
    End Using

    Return True
  End Function
  Private ReadOnly Property Name As String Implements IGH_ItemDescription.Name
    Get
      Return "Colour"
    End Get
  End Property
  Private ReadOnly Property Identity As String Implements IGH_ItemDescription.Identity
    Get
      Return "Colour"
    End Get
  End Property
  Private ReadOnly Property Description As String Implements IGH_ItemDescription.Description
    Get
      Return [TypeDescription]
    End Get
  End Property
#End Region

#Region "proxy"
  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_Proxy(Me)
  End Function
#End Region
End Class
End Namespace
