Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ColourComponents
    ''' <summary>
    ''' Holds only Shared helpers. The private constructor stops instances being made.
    ''' </summary>
    Public NotInheritable Class ColourUtil
        Private Sub New()
            ' suppress the compiler warning and make the public free sub constructor go away so nobody can create instances of this class.
        End Sub

        ''' <summary>
        ''' Construct a Grasshopper color from an ARGB definition.
        ''' </summary>
        ''' <param name="A">Alpha channel.</param>
        ''' <param name="R">Red channel.</param>
        ''' <param name="G">Green channel.</param>
        ''' <param name="B">Blue channel.</param>
        Public Shared Function ColourFromARGB(ByVal A As Integer, ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As GH_Colour
            ' Color.FromArgb throws for a channel outside 0 to 255, so each channel is clamped
            ' first. For example, 300 becomes 255 and -5 becomes 0.
            A = System.Math.Min(A, 255)
            A = System.Math.Max(A, 0)
            R = System.Math.Min(R, 255)
            R = System.Math.Max(R, 0)
            G = System.Math.Min(G, 255)
            G = System.Math.Max(G, 0)
            B = System.Math.Min(B, 255)
            B = System.Math.Max(B, 0)
            Return New GH_Colour(System.Drawing.Color.FromArgb(A, R, G, B))
        End Function

        ''' <summary>
        ''' ColourFromARGB overload converts a Double value to an Integer.
        ''' </summary>
        Public Shared Function ColourFromARGB(ByVal A As Double, ByVal R As Double, ByVal G As Double, ByVal B As Double) As GH_Colour
            ' Fractions scale onto 0 to 255, and Convert.ToInt32 rounds ties to even, so 0.5 gives
            ' 127.5, which becomes 128. Conversion comes before clamping, so NaN or a product
            ' beyond the Int32 range throws instead of being clamped.
            Dim Alpha As Integer = Convert.ToInt32(A * 255)
            Dim Red As Integer = Convert.ToInt32(R * 255)
            Dim Green As Integer = Convert.ToInt32(G * 255)
            Dim Blue As Integer = Convert.ToInt32(B * 255)

            ' Bound the input parameters.
            Alpha = System.Math.Min(Alpha, 255)
            Alpha = System.Math.Max(Alpha, 0)
            Red = System.Math.Min(Red, 255)
            Red = System.Math.Max(Red, 0)
            Green = System.Math.Min(Green, 255)
            Green = System.Math.Max(Green, 0)
            Blue = System.Math.Min(Blue, 255)
            Blue = System.Math.Max(Blue, 0)
            Return New GH_Colour(System.Drawing.Color.FromArgb(Alpha, Red, Green, Blue))

        End Function

    End Class
End Namespace
