Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace EquationComponents
    ''' <summary>
    ''' Draws the standard component and then a row of labelled boxes below it. Double-clicks go
    ''' through to the base behaviour.
    ''' </summary>
    Public Class Component_MathScribbleAttributes
        Inherits GH_ComponentAttributes

        Public Sub New(ByVal owner As Component_MathScribble)
            MyBase.New(owner)
        End Sub

        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If (e.Button = MouseButtons.Left) Then
            End If
            ' Every button, left included, ends up in the base double-click handling.
            Return MyBase.RespondToMouseDoubleClick(sender, e)
        End Function

        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As System.Drawing.Graphics, ByVal channel As GH_CanvasChannel)
            MyBase.Render(canvas, graphics, channel)

            ' In addition to the 'usual', draw some buttons at the bottom
            If (channel = GH_CanvasChannel.Wires) Then

                ' Rectangle needs integer coordinates, and Convert.ToInt32 rounds to the nearest
                ' integer, sending halves to even.
                Dim cx As Integer = Convert.ToInt32(Pivot.X)
                Dim cy As Integer = Convert.ToInt32(Pivot.Y)

                Dim format As StringFormat = GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Near)
                ' The 25x25 cell starts 100 left of and 100 below the pivot. Each label then
                ' shifts right by one cell width, so the five labels span from cx-100 to cx+25.
                ' Only the first cell gets an outline.
                Dim rectangle As New Rectangle(cx - 100, cy + 100, 25, 25)
                graphics.DrawRectangle(Pens.Red, rectangle)
                graphics.DrawString("...", GH_FontServer.Standard, Brushes.Black, rectangle, format)
                rectangle.X = rectangle.Right
                graphics.DrawString("___", GH_FontServer.Standard, Brushes.Black, rectangle, format)
                rectangle.X = rectangle.Right
                graphics.DrawString("---", GH_FontServer.Standard, Brushes.Black, rectangle, format)
                rectangle.X = rectangle.Right
                graphics.DrawString("fff", GH_FontServer.Standard, Brushes.Black, rectangle, format)
                rectangle.X = rectangle.Right
                graphics.DrawString("ooo", GH_FontServer.Standard, Brushes.Black, rectangle, format)
                rectangle.X = rectangle.Right

            End If
        End Sub

    End Class

    ''' <summary>
    ''' This component has no inputs and one text output. SolveInstance does nothing, so the output
    ''' stays empty.
    ''' </summary>
    Public Class Component_MathScribble
        Inherits GH_Component

#Region " Standard "

        Public Sub New()
            MyBase.New("Function", "F", "Function evaluator", "Math", "Script")
        End Sub

        Public Overrides Sub CreateAttributes()
            ' Swapping in the custom attributes is what makes the extra Render drawing appear.
            m_attributes = New Component_MathScribbleAttributes(Me)
        End Sub

        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return MyBase.Icon
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Saved documents locate the component by this GUID, so it must stay fixed.
                Return New Guid("{29E3EDD6-7731-4acf-92E1-D84D5DDB5AF7}")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.Register_StringParam("Function", "F", "The locally defined function")
        End Sub

#End Region

#Region " Runtime "

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        End Sub

#End Region

    End Class

    ''' <summary> Definition of a variant type, which is used in expressions </summary>
    Public Class GH_ParserVariantType
        Inherits GH_Goo(Of GH_Variant)

#Region " Constructors and Copy/Duplicate functions "
        ''' <summary> Construct a new undefined type </summary>
        Public Sub New()
        End Sub
        ''' <summary> Construct a new type by copying from an existing instance </summary>
        Public Sub New(ByVal var As GH_Variant)
            ' The wrapper stores a duplicate, not the caller's instance. Nothing stays Nothing,
            ' which leaves IsValid False.
            If (var Is Nothing) Then Value = Nothing Else Value = var.Duplicate
        End Sub
        ''' <summary> Construct a new type by copying from an existing instance </summary>
        Public Sub New(ByVal var As GH_ParserVariantType)
            ' var itself must not be Nothing, because var.Value is read directly.
            Me.New(var.Value)
        End Sub
        ''' <summary> Duplicate the entire type, composed of the underlying data </summary>
        Public Overrides Function Duplicate() As IGH_Goo
            Return DuplicateVariant()
        End Function
        ''' <summary> Duplicate the type, composed of the underlying data </summary>
        Public Function DuplicateVariant() As GH_ParserVariantType
            ' Copies through the GH_Variant constructor, which duplicates the contained value.
            Return New GH_ParserVariantType(Me)
        End Function
#End Region

#Region " Properties "
        ''' <summary> Check if the composed data is valid </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return Value IsNot Nothing
            End Get
        End Property
        Public Overrides Function ToString() As String
            If (Value Is Nothing) Then Return "Null" Else Return String.Format("{0}: {1}", Value.Type, Value.ToString)
        End Function
        ''' <summary> User string for describing a type </summary>
        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "Variant type used in Grasshopper expressions"
            End Get
        End Property
        ''' <summary> User string for naming a type </summary>
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Variant"
            End Get
        End Property
#End Region

#Region " Base cast operators "
        ''' <summary> Cast an object to currently contained data type </summary>
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            ' When the conversion yields Nothing, False is returned and Value is left as it was.
            Dim v As GH_Variant = GH_Convert.ToVariant(source)
            If (v Is Nothing) Then Return False
            Value = v
            Return True
        End Function
        ''' <summary> Cast currently contained data to a given plain data type </summary>
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            ' Succeeds only for targets able to hold a GH_Variant, such as Object. If Value is
            ' Nothing, target becomes Nothing but True is still returned.
            If GetType(T).IsAssignableFrom(GetType(GH_Variant)) Then
                target = CType(CObj(Value), T)
                Return True
            End If

            Return False
        End Function
#End Region

    End Class
End Namespace
