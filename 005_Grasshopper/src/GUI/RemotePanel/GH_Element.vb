Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI.RemotePanel
    ''' <summary>
    ''' Base for remote panel elements. Subclasses must implement Render. Every mouse handler
    ''' returns Ignore unless overridden.
    ''' </summary>
    Public MustInherit Class GH_Element

#Region " Members "

        Private m_area As Rectangle
        Private m_margin As Padding
        Private m_frontend As IGH_ParentControl

#End Region

#Region " Constructors "

        Protected Sub New(ByVal frontend As IGH_ParentControl)
            m_frontend = frontend
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Gets an interaction back to the drawing area.
        ''' </summary>
        Public ReadOnly Property FrontEnd() As IGH_ParentControl
            Get
                Return m_frontend
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the X coordinate of this Element.
        ''' </summary>
        Public Overridable Property X() As Integer
            Get
                Return m_area.X
            End Get
            Set(ByVal value As Integer)
                m_area.X = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Y coordinate of this Element.
        ''' </summary>
        Public Overridable Property Y() As Integer
            Get
                Return m_area.Y
            End Get
            Set(ByVal value As Integer)
                m_area.Y = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the width of this Element.
        ''' </summary>
        Public Overridable Property Width() As Integer
            Get
                Return m_area.Width
            End Get
            Set(ByVal value As Integer)
                m_area.Width = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the height of this Element
        ''' </summary>
        Public Overridable Property Height() As Integer
            Get
                Return m_area.Height
            End Get
            Set(ByVal value As Integer)
                m_area.Height = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Margin of this Element.
        ''' </summary>
        Public Overridable Property Margin() As Padding
            Get
                Return m_margin
            End Get
            Set(ByVal value As Padding)
                m_margin = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the bounds of this Element.
        ''' </summary>
        Public Overridable Property Area() As Rectangle
            Get
                Return m_area
            End Get
            Set(ByVal value As Rectangle)
                ' None of these setters raise DisplayExpired or LayoutExpired, so whoever changes
                ' geometry must call OnDisplayExpired or OnLayoutExpired.
                m_area = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the bounds (minus margin) of this Element.
        ''' </summary>
        Public Overridable ReadOnly Property ClientArea() As Rectangle
            Get
                ' The margin is subtracted from the area. Example: Area (10,20,100,50) with margin
                ' Left 4, Right 6, Top 2, Bottom 3 gives (14,22,90,45). Nothing is clamped, so
                ' margins wider than the area produce negative sizes.
                Return New Rectangle(m_area.X + m_margin.Left, m_area.Y + m_margin.Top, m_area.Width - m_margin.Horizontal, m_area.Height - m_margin.Vertical)
            End Get
        End Property

        Public Overridable Function Contains(ByVal pt As Point) As Boolean
            ' Hit testing uses the client area, so points inside the margin are not hits.
            ' Rectangle.Contains excludes the right and bottom edges.
            Return ClientArea.Contains(pt)
        End Function

        ''' <summary>
        ''' Gets the Desired Width of this Element
        ''' </summary>
        Public Overridable ReadOnly Property DesiredWidth() As Integer
            Get
                ' By default the desired size is the current size. Override these to request a
                ' different size during layout.
                Return m_area.Width
            End Get
        End Property

        ''' <summary>
        ''' Gets the Desired Height of this element.
        ''' </summary>
        Public Overridable ReadOnly Property DesiredHeight() As Integer
            Get
                Return m_area.Height
            End Get
        End Property

#End Region

#Region " Events "

        ''' <summary>
        ''' Announces that this element has expired and should be repainted.
        ''' </summary>
        Public Event DisplayExpired(ByVal sender As GH_Element)
        Public Sub OnDisplayExpired()
            ' If nothing is subscribed, raising the event does nothing.
            RaiseEvent DisplayExpired(Me)
        End Sub

        ''' <summary>
        ''' Announces that the layout of a Panel has expired and is updated.
        ''' </summary>
        Public Event LayoutExpired(ByVal sender As GH_Element)
        Public Sub OnLayoutExpired()
            RaiseEvent LayoutExpired(Me)
        End Sub

#End Region

#Region " Execution Methods "

        ''' <summary>
        ''' Draws the desired border pen around the selected item during interaction
        ''' </summary>
        Protected Sub RenderDefaultEditModeOverlay(ByVal G As Graphics)
            ' An alpha of 100 out of 255 washes the element toward white while the element still
            ' shows through.
            Dim _rubberBrush As New SolidBrush(Color.FromArgb(100, Color.White))
            G.FillRectangle(_rubberBrush, ClientArea)
            _rubberBrush.Dispose()

            Dim _rubberPen As New Pen(Color.Black)
            ' This gives a two-on, two-off dashed outline drawn over the same client area as the
            ' wash.
            _rubberPen.DashPattern = New Single() {2, 2}
            G.DrawRectangle(_rubberPen, ClientArea)
            _rubberPen.Dispose()
        End Sub

        Public MustOverride Sub Render(ByVal G As Graphics)

#End Region

#Region " Response Methods "

        Public Overridable Function RespondToMouseDoubleClick(ByVal e As MouseEventArgs) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function

        Public Overridable Function RespondToMouseClick(ByVal e As MouseEventArgs) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function

        Public Overridable Function RespondToMouseDown(ByVal e As MouseEventArgs) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function

        Public Overridable Function RespondToMouseMove(ByVal e As MouseEventArgs) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function

        Public Overridable Function RespondToMouseUp(ByVal e As MouseEventArgs) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function

#End Region

    End Class
End Namespace
