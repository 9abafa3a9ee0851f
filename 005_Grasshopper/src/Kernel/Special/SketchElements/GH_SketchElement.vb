' Provides an abstract base for sketch elements. Subclasses must supply Write and Read for
' serialization through GH_IO, and may override GraphicsPath, which BoundingBox turns into bounds.
' Both picking overloads return False by default. The instance-description members are fixed:
' NickName and Name share one value, InstanceDescription mirrors Description, the category is
' always "Sketch"/"Elements", and the Guid is always empty.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special.SketchElements
Imports Grasshopper.Kernel.Attributes

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special.SketchElements
  Partial Public MustInherit Class GH_SketchElement
    Implements IGH_SketchElement

    ''' <summary>
    ''' Each concrete element writes its own state here and reads it back in Read, so the two must
    ''' stay symmetric.
    ''' </summary>
    Public MustOverride Function Write(writer As GH_IWriter) As Boolean Implements IGH_SketchElement.Write
    Public MustOverride Function Read(reader As GH_IReader) As Boolean Implements IGH_SketchElement.Read

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' When GraphicsPath is left at its default of Nothing, the result is RectangleF.Empty.
    ''' </summary>
    Public Overridable ReadOnly Property BoundingBox As RectangleF Implements IGH_SketchElement.BoundingBox
      Get
        Dim path As GraphicsPath = Me.GraphicsPath
        If (path Is Nothing) Then Return RectangleF.Empty
        ' GetBounds ignores pen width, so the bounds leave out stroke thickness.
        Return path.GetBounds()
      End Get
    End Property

    ''' <summary>
    ''' With this default, no point hits an element unless a subclass overrides it.
    ''' </summary>
    Public Overridable Function IsPickPoint(pt As PointF) As Boolean Implements IGH_SketchElement.IsPickPoint
      Return False
    End Function

    ''' <summary>
    ''' Region picking also defaults to False, whatever the box or crossing mode.
    ''' </summary>
    Public Overridable Function IsPickPoint(box As RectangleF, bCrossingBox As GH_PickBox) As Boolean Implements IGH_SketchElement.IsPickPoint
      Return False
    End Function

    ''' <summary>
    ''' The outline of the element; Nothing when it has none.
    ''' </summary>
    Public Overridable ReadOnly Property GraphicsPath As GraphicsPath
      Get
        Return Nothing
      End Get
    End Property

    Public Property Name As String Implements IGH_InstanceDescription.Name
    Public Property Description As String Implements IGH_InstanceDescription.Description

    ''' <summary>
    ''' Reads and writes Name, so setting either one changes both.
    ''' </summary>
    Public Property NickName As String Implements IGH_InstanceDescription.NickName
      Get
        Return Me.Name
      End Get
      Set(Value As String)
        Me.Name = Value
      End Set
    End Property

    Public ReadOnly Property InstanceDescription As String Implements IGH_InstanceDescription.InstanceDescription
      Get
        Return Me.Description
      End Get
    End Property

    ''' <summary>
    ''' The setter discards its value, so the getter always returns "Sketch".
    ''' </summary>
    Public Property Category As String Implements IGH_InstanceDescription.Category
      Get
        Return "Sketch"
      End Get
      Set(Value As String)

      End Set
    End Property

    Public Property SubCategory As String Implements IGH_InstanceDescription.SubCategory
      Get
        Return "Elements"
      End Get
      Set(Value As String)

      End Set
    End Property

    ''' <summary>
    ''' Reports False even though Category returns text.
    ''' </summary>
    Public ReadOnly Property HasCategory As Boolean Implements IGH_InstanceDescription.HasCategory
      Get
        Return False
      End Get
    End Property

    Public ReadOnly Property HasSubCategory As Boolean Implements IGH_InstanceDescription.HasSubCategory
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, not an empty sequence, so callers must check for it.
    ''' </summary>
    Public ReadOnly Property Keywords As IEnumerable(Of String) Implements IGH_InstanceDescription.Keywords
      Get
        Return Nothing
      End Get

    End Property

    Public ReadOnly Property InstanceGuid As Guid Implements IGH_InstanceDescription.InstanceGuid
      Get
        Return Guid.Empty
      End Get
    End Property
    ''' <summary>
    ''' Both overloads do nothing, so InstanceGuid stays Guid.Empty.
    ''' </summary>
    Public Sub NewInstanceGuid() Implements IGH_InstanceDescription.NewInstanceGuid

    End Sub
    Public Sub NewInstanceGuid(UUID As Guid) Implements IGH_InstanceDescription.NewInstanceGuid

    End Sub

  End Class

End Namespace
