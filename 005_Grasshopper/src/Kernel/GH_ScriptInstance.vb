' GH_ScriptInstance is an abstract base for script instances. It supplies empty preview drawing
' and before/after run hooks plus an empty clipping box, leaving InvokeRunScript as the one member
' a subclass must implement. Subclasses override the draw methods and ClippingBox to show
' previews.
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Windows.Forms
Imports System.ComponentModel

Imports Rhino
Imports Rhino.Geometry

Imports GH_IO

Namespace Grasshopper.Kernel
  Public MustInherit Class GH_ScriptInstance
    Implements IGH_ScriptInstance

    ''' <summary>
    ''' Returns an empty box unless a subclass overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property
    Public Overridable Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Overridable Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    End Sub
    Public Overridable Sub BeforeRunScript() Implements IGH_ScriptInstance.BeforeRunScript
    End Sub
    Public Overridable Sub AfterRunScript() Implements IGH_ScriptInstance.AfterRunScript
    End Sub
    ''' <summary>
    ''' The owning component, the Rhino document, the iteration index, the input values and the data
    ''' access object are all passed through to the subclass.
    ''' </summary>
    Public MustOverride Sub InvokeRunScript(ByVal owner As IGH_Component, _
                                            ByVal rhinoDocument As Object, _
                                            ByVal iteration As Integer, _
                                            ByVal inputs As List(Of Object), _
                                            ByVal DA As IGH_DataAccess) Implements IGH_ScriptInstance.InvokeRunScript

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' The getter always returns False, and any value assigned is discarded.
    ''' </summary>
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return False
      End Get
      Set(ByVal Value As Boolean)

      End Set
    End Property

    ''' <summary>
    ''' Always True and not overridable, so every instance reports that it can preview.
    ''' </summary>
    <Description("Should be set to True if the script can handle previews")> _
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

  End Class
End Namespace
