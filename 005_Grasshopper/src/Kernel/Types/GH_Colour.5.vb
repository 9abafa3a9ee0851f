' Wraps a System.Drawing.Color as Grasshopper data, with a validity test, casting to and from
' other objects, and storage under one key. The IGH_QuickCast members let generic code compare,
' hash, measure distances between and convert colours without knowing the type: some return a
' value and others throw InvalidCastException. Its nested proxy exposes the colour, its packed
' integer and each channel as editable properties. Every proxy setter builds a new Color and
' assigns it to the owning GH_Colour.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Types

    Public Class GH_Colour
        Inherits GH_Goo(Of System.Drawing.Color)
        Implements IGH_QuickCast

        ''' <summary>
        ''' Creates a default GH_Colour, initialized as (0, 0, 0, 0)
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal colour As Color)
            MyBase.New(colour)
        End Sub
        Public Sub New(ByVal other As GH_Colour)
            MyBase.New(other.Value)
        End Sub

        Public Overrides Function Duplicate() As IGH_Goo
            Return Me.DuplicateColour
        End Function
        Public Function DuplicateColour() As GH_Colour
            Return New GH_Colour(Me)
        End Function

        ''' <summary>
        ''' Color.IsEmpty is true only for an uninitialised Color, such as the one the parameterless
        ''' constructor leaves, and not for a colour built from zero channel values, so transparent
        ''' black made with FromArgb is still valid.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return Not (Me.m_value.IsEmpty)
            End Get
        End Property
        Public Overrides ReadOnly Property IsValidWhyNot() As String
            Get
                If Me.IsValid Then
                    Return String.Empty
                End If
                Return "Colour is empty."
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return GH_Format.FormatColour(Me.m_value)
        End Function

        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "A 32bit, ARGB colour"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Colour"
            End Get
        End Property

        ''' <summary>
        ''' All conversion rules come from GH_Convert.ToColor with both primary and secondary
        ''' conversions allowed; the result is written straight into m_value.
        ''' </summary>
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean

            Return GH_Convert.ToColor(source, m_value, GH_Conversion.Both)

        End Function
        ''' <summary>
        ''' Succeeds when a T variable can hold the type in GH_TypeLib.t_color, for example when T
        ''' is Object; any other T returns False and leaves target unchanged.
        ''' </summary>
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

            If (GetType(T).IsAssignableFrom(GH_TypeLib.t_color)) Then
                ' The value is boxed first because VB can't DirectCast a Color directly to an
                ' unconstrained generic T.
                Dim obj As Object = Me.m_value

                target = DirectCast(obj, T)
                Return True
            End If
            Return False

        End Function

        Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
            Get
                Return GH_QuickCastType.col
            End Get
        End Property
        Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
            Return Me.m_value.GetHashCode
        End Function
        ''' <summary>
        ''' Gives 0 for identical colours and at most 2 when all four channels differ by 255, since
        ''' each scaled difference is at most 1.
        ''' </summary>
        Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance

            'Euclidian distance between the channels. The m_Scale occurs because the formula needs
            'inputs between 0.0 and 1.0, but the incoming colour values are 8-bits unsigned.

            If (other.QC_Type <> GH_QuickCastType.col) Then
                Throw New InvalidOperationException("GH_Colour.QC_Distance cannot be called with a parameter of type " + other.GetType.FullName)
            End If

            Dim col As Color = other.QC_Col

            Dim m_Scale As Double = 1.0R / 255.0R

            ' Converting to Integer first keeps the subtraction out of the Byte type, so a
            ' difference such as 0 - 255 gives -255 before Abs.
            Dim R_Diff As Double = m_Scale * Math.Abs(CInt(Me.m_value.R) - col.R)
            Dim G_Diff As Double = m_Scale * Math.Abs(CInt(Me.m_value.G) - col.G)
            Dim B_Diff As Double = m_Scale * Math.Abs(CInt(Me.m_value.B) - col.B)
            Dim A_Diff As Double = m_Scale * Math.Abs(CInt(Me.m_value.A) - col.A)

            ' Example: opaque red against opaque black gives an R difference of 255/255 = 1 and 0
            ' for the other channels, so the distance is 1.
            Return Math.Sqrt(R_Diff * R_Diff + G_Diff * G_Diff + B_Diff * B_Diff + A_Diff * A_Diff)

        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
            ' Only a value equal to Color.Black gives False; every other colour, including fully
            ' transparent ones, gives True.
            Return (Me.m_value <> Color.Black)
        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
            Throw New InvalidCastException("GH_Colour cannot be cast to Grasshopper.Kernel.Types.Complex")
        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
            Throw New InvalidCastException("GH_Colour cannot be cast to Rhino.Geometry.Matrix")
        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
            ' Packs alpha, red, green and blue into one Int32 with alpha in the high byte; opaque
            ' red gives &HFFFF0000, which is -65536.
            Return Me.m_value.ToArgb
        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
            Throw New InvalidCastException("GH_Colour cannot be cast to Grasshopper.Kernel.Types.Complex")
        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Text() As String Implements IGH_QuickCast.QC_Text
            Return GH_Format.FormatColour(Me.m_value)
        End Function
        ''' <summary>
        ''' Uses GH_Convert's secondary conversion and ignores its Boolean result; pt starts at the
        ''' origin.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
            Dim pt As New Rhino.Geometry.Point3d
            GH_Convert.ToPoint3d(Me.m_value, pt, GH_Conversion.Secondary)
            Return pt
        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
            Dim vec As New Rhino.Geometry.Vector3d
            GH_Convert.ToVector3d(Me.m_value, vec, GH_Conversion.Secondary)
            Return vec
        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
            Return Me.m_value
        End Function
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Shadows Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
            Throw New InvalidCastException("GH_Colour cannot be cast to Rhino.Geometry.Interval")
        End Function

        ''' <summary>
        ''' Gives a total order: values of different quick-cast types are ordered by their type
        ''' enum, and colours are compared channel by channel in the order R, G, B, A.
        ''' </summary>
        Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo

            If (Me.QC_Type <> other.QC_Type) Then
                Return CType(Me.QC_Type, IComparable).CompareTo(other.QC_Type)
            End If

            ' The first channel that differs decides the result; for example (10,200,0,255)
            ' against (11,0,0,0) is negative from R alone, whatever the other channels hold.
            Dim rc As Integer = Me.m_value.R.CompareTo(other.QC_Col.R)
            If (rc <> 0) Then Return rc
            rc = Me.m_value.G.CompareTo(other.QC_Col.G)
            If (rc <> 0) Then Return rc
            rc = Me.m_value.B.CompareTo(other.QC_Col.B)
            If (rc <> 0) Then Return rc
            rc = Me.m_value.A.CompareTo(other.QC_Col.A)
            If (rc <> 0) Then Return rc

            Return 0

        End Function


        ''' <summary>
        ''' Stores only the colour under the key "color" and returns True without calling the base
        ''' class.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

            writer.SetDrawingColor("color", m_value)
            Return True

        End Function
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

            ' Reads the key without checking whether it exists, so a record without "color"
            ' depends on how GetDrawingColor handles a missing item.
            m_value = reader.GetDrawingColor("color")
            Return True

        End Function

        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_Proxy(Me)
        End Function

        ''' <summary>
        ''' Editor proxy whose setters each build a new Color from the owner's current channels,
        ''' assign it to the owner and clear UserString.
        ''' </summary>
        Private Class GH_Proxy
            Inherits GH_GooProxy(Of GH_Colour)

            Public Sub New(ByVal Value As GH_Colour)
                MyBase.New(Value)
            End Sub

            Public Overrides ReadOnly Property IsParsable() As Boolean
                Get
                    Return True
                End Get
            End Property
            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                Dim colour As Color
                ' Parsing text uses only secondary conversion; on failure the owner's value is
                ' left as it was and False is returned.
                If (GH_Convert.ToColor([in], colour, GH_Conversion.Secondary)) Then
                    Me.Owner.Value = colour
                    Return True
                End If
                Return False
            End Function


            ''' <summary>
            ''' RefreshProperties.All makes a property grid re-read every property, because changing
            ''' any one of them changes the integer, the colour and the channel values together.
            ''' </summary>
            <Category("Colour"), Description("The integer representation of this colour"), DisplayName("Integer"), RefreshProperties(RefreshProperties.All)> Public Property ARGB_Integer As Integer
                Get
                    Return Me.Owner.Value.ToArgb
                End Get
                Set(ByVal value As Integer)
                    ' FromArgb(Integer) takes all 32 bits including alpha, so -65536 gives opaque
                    ' red and a value with a zero high byte gives a fully transparent colour.
                    Me.Owner.Value = Color.FromArgb(value)
                    Me.UserString = Nothing
                End Set
            End Property

            <Category("Colour"), Description("The colour itself"), RefreshProperties(RefreshProperties.All)> Public Property Colour As Color
                Get
                    Return Me.Owner.Value
                End Get
                Set(ByVal value As Color)
                    Me.Owner.Value = value
                    Me.UserString = Nothing
                End Set
            End Property


            <Category("Channels"), Description("The amount of red"), RefreshProperties(RefreshProperties.All)> Public Property Red As Integer
                Get
                    Return Me.Owner.Value.R
                End Get
                Set(ByVal value As Integer)
                    ' Clamps the input to 0..255 before building the colour, so 300 becomes 255
                    ' and -5 becomes 0; the other three channels are copied unchanged.
                    value = Math.Max(value, 0)
                    value = Math.Min(value, 255)

                    Me.Owner.Value = Color.FromArgb(Me.Owner.Value.A, value, Me.Owner.Value.G, Me.Owner.Value.B)
                    Me.UserString = Nothing
                End Set
            End Property

            <Category("Channels"), Description("The amount of green"), RefreshProperties(RefreshProperties.All)> Public Property Green As Integer
                Get
                    Return Me.Owner.Value.G
                End Get
                Set(ByVal value As Integer)
                    value = Math.Max(value, 0)
                    value = Math.Min(value, 255)

                    Me.Owner.Value = Color.FromArgb(Me.Owner.Value.A, Me.Owner.Value.R, value, Me.Owner.Value.B)
                    Me.UserString = Nothing
                End Set
            End Property

            <Category("Channels"), Description("The amount of blue"), RefreshProperties(RefreshProperties.All)> Public Property Blue As Integer
                Get
                    Return Me.Owner.Value.B
                End Get
                Set(ByVal value As Integer)
                    value = Math.Max(value, 0)
                    value = Math.Min(value, 255)

                    Me.Owner.Value = Color.FromArgb(Me.Owner.Value.A, Me.Owner.Value.R, Me.Owner.Value.G, value)
                    Me.UserString = Nothing
                End Set
            End Property

            <Category("Channels"), Description("The amount of transparency"), RefreshProperties(RefreshProperties.All)> Public Property Alpha As Integer
                Get
                    Return Me.Owner.Value.A
                End Get
                Set(ByVal value As Integer)
                    value = Math.Max(value, 0)
                    value = Math.Min(value, 255)

                    Me.Owner.Value = Color.FromArgb(value, Me.Owner.Value.R, Me.Owner.Value.G, Me.Owner.Value.B)
                    Me.UserString = Nothing
                End Set
            End Property

        End Class

    End Class

End Namespace
