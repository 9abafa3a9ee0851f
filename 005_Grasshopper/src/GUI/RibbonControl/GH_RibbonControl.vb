' Lays out rectangular ribbon elements and carries mouse capture state between them. Layout stores
' one outer Region rectangle and derives two inner rectangles from it on every read: ContentRegion
' sits inside the margin, and ClientRegion sits inside both the margin and the padding. The mouse
' event args type copies a Windows Forms mouse event. It adds the interactive object that
' currently owns the press, plus a Release flag that records when that owner gave it up.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas


Namespace Grasshopper.GUI.RibbonControl
#Region "Layout Object"
  Public Class GH_RibbonControlLayout
    ''' <summary>
    ''' Outer rectangle, margin included. ContentRegion and ClientRegion are recomputed from it on
    ''' each access, so changing Region, the margin or the padding moves both of them at once.
    ''' </summary>
    Public Region As Rectangle
    Private m_visible As Boolean
    Private m_padding As Padding
    Private m_margin As Padding

    Public Property Visible() As Boolean
      Get
        Return m_visible
      End Get
      Set(ByVal value As Boolean)
        m_visible = value
      End Set
    End Property
    Public Property Padding() As Padding
      Get
        Return m_padding
      End Get
      Set(ByVal value As Padding)
        m_padding = value
      End Set
    End Property
    ''' <summary>
    ''' Padding is a structure, so these per-side setters assign through the m_padding field.
    ''' Changing a side on the value returned by the Padding property would only alter a copy.
    ''' </summary>
    Public Property Padding_Top() As Integer
      Get
        Return m_padding.Top
      End Get
      Set(ByVal value As Integer)
        m_padding.Top = value
      End Set
    End Property
    Public Property Padding_Left() As Integer
      Get
        Return m_padding.Left
      End Get
      Set(ByVal value As Integer)
        m_padding.Left = value
      End Set
    End Property
    Public Property Padding_Right() As Integer
      Get
        Return m_padding.Right
      End Get
      Set(ByVal value As Integer)
        m_padding.Right = value
      End Set
    End Property
    Public Property Padding_Bottom() As Integer
      Get
        Return m_padding.Bottom
      End Get
      Set(ByVal value As Integer)
        m_padding.Bottom = value
      End Set
    End Property

    Public Property Margin() As Padding
      Get
        Return m_margin
      End Get
      Set(ByVal value As Padding)
        m_margin = value
      End Set
    End Property
    Public Property Margin_Top() As Integer
      Get
        Return m_margin.Top
      End Get
      Set(ByVal value As Integer)
        m_margin.Top = value
      End Set
    End Property
    Public Property Margin_Left() As Integer
      Get
        Return m_margin.Left
      End Get
      Set(ByVal value As Integer)
        m_margin.Left = value
      End Set
    End Property
    Public Property Margin_Right() As Integer
      Get
        Return m_margin.Right
      End Get
      Set(ByVal value As Integer)
        m_margin.Right = value
      End Set
    End Property
    Public Property Margin_Bottom() As Integer
      Get
        Return m_margin.Bottom
      End Get
      Set(ByVal value As Integer)
        m_margin.Bottom = value
      End Set
    End Property

    ''' <summary>
    ''' Hit testing excludes the margin but counts the padding as inside. For example, Region
    ''' (0,0,28,28) with a margin of 2 on every side gives content 2..26, so point (1,1) misses.
    ''' </summary>
    Public Overridable Function Contains(ByVal pt As System.Drawing.Point) As Boolean
      Return ContentRegion.Contains(pt)
    End Function
    Public Property ContentRegion() As Rectangle
      Get
        Return Rectangle.FromLTRB(Region.Left + m_margin.Left, Region.Top + m_margin.Top, Region.Right - m_margin.Right, Region.Bottom - m_margin.Bottom)
      End Get
      Set(ByVal value As Rectangle)
        ' This is the inverse of the getter: it grows the given rectangle by the margin and stores
        ' the result in Region. Reading ContentRegion back therefore returns the same rectangle as
        ' long as the margin is unchanged.
        Region = Rectangle.FromLTRB(value.Left - m_margin.Left, value.Top - m_margin.Top, value.Right + m_margin.Right, value.Bottom + m_margin.Bottom)
      End Set
    End Property
    Public Property ClientRegion() As Rectangle
      Get
        ' Each side is inset by margin plus padding. For example, Region.Left 10, margin left 2
        ' and padding left 3 give a client left of 15.
        Return Rectangle.FromLTRB(Region.Left + (m_margin.Left + m_padding.Left), Region.Top + (m_margin.Top + m_padding.Top), Region.Right - (m_margin.Right + m_padding.Right), Region.Bottom - (m_margin.Bottom + m_padding.Bottom))
      End Get
      Set(ByVal value As Rectangle)
        Region = Rectangle.FromLTRB(value.Left - (m_margin.Left + m_padding.Left), value.Top - (m_margin.Top + m_padding.Top), value.Right + (m_margin.Right + m_padding.Right), value.Bottom + (m_margin.Bottom + m_padding.Bottom))
      End Set
    End Property
    ''' <summary>
    ''' Does nothing in the base class; derived items override it to size their Region.
    ''' </summary>
    Public Overridable Sub PerformLayout()
    End Sub
  End Class
#End Region
#Region "Mouse Event Object"
  ''' <summary>
  ''' Extends the mouse event with capture state. ActiveObject is the object that claimed the
  ''' current press, and Release tells the dispatcher that the claim was just dropped.
  ''' </summary>
  Public Class GH_RibbonMouseEventArgs
    Inherits MouseEventArgs
    Protected m_activeobject As IGH_RibbonInteractiveObject
    Protected m_release As Boolean

    Public Sub New(ByVal e As System.Windows.Forms.MouseEventArgs)
      MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
      ' A wrapped event starts with no active object and Release False.
      m_release = False
    End Sub
    Public Sub New(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal nActiveObject As IGH_RibbonInteractiveObject)
      Me.New(e)
      m_activeobject = nActiveObject
    End Sub
    Public Sub Reset()
      m_activeobject = Nothing
      m_release = False
    End Sub
    Public ReadOnly Property ActiveObject() As IGH_RibbonInteractiveObject
      Get
        Return m_activeobject
      End Get
    End Property
    Public ReadOnly Property IsActiveObject() As Boolean
      Get
        Return (m_activeobject IsNot Nothing)
      End Get
    End Property
    Public ReadOnly Property Release() As Boolean
      Get
        Return m_release
      End Get
    End Property
    Public Sub NewActiveObject(ByVal nObject As IGH_RibbonInteractiveObject)
      m_activeobject = nObject
      ' Claiming clears Release, undoing any release made earlier while handling the same event.
      m_release = False
    End Sub
    Public Sub ReleaseActiveObject()
      m_activeobject = Nothing
      m_release = True
    End Sub
    Public Sub ReleaseActiveObject(ByVal owner_filter As IGH_RibbonInteractiveObject)
      ' Releases only when the caller is the current active object, compared by reference, so one
      ' object cannot drop another's claim. Passing Nothing while nothing is held still sets
      ' Release True.
      If (owner_filter IsNot m_activeobject) Then Return
      m_activeobject = Nothing
      m_release = True
    End Sub
  End Class
#End Region

End Namespace
