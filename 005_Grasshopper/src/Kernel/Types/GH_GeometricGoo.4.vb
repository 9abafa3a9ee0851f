Imports RMA.OpenNURBS
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' GH_GeometricGoo is a base class for geometric instances.
  ''' </summary>
  Public MustInherit Class GH_GeometricGoo
    Implements IGH_GeometricGoo

#Region " Fields "
    ''' <summary>
    ''' Lazily filled bounding box cache. Nothing means not yet computed: Boundingbox fills it and
    ''' ClearCaches empties it. Code that changes the geometry in place must call ClearCaches, or
    ''' Boundingbox keeps returning the old box.
    ''' </summary>
    Protected m_Box As OnBoundingBox
    ''' <summary>
    ''' Guid.Empty marks geometry that is not referenced. Any other value makes IsReferencedGeometry
    ''' return True.
    ''' </summary>
    Protected m_UUID As Guid = Guid.Empty
#End Region

#Region " Protected Constructors "
    ''' <summary>
    ''' Default local constructor for GeometricGoo types. This constructor 
    ''' initializes a blank instance that has no reference ID assigned to it.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Default local constructor for GeometricGoo types. This constructor 
    ''' initializes a referenced geometric type.
    ''' </summary>
    ''' <param name="uuid">ReferenceID for this geometry instance.</param>
    Protected Sub New(ByVal uuid As Guid)
      ' The ID is stored as given. Passing Guid.Empty gives the same state as the parameterless
      ' constructor.
      m_UUID = uuid
    End Sub
#End Region

#Region " Casting methods "
    ''' <summary>
    ''' Call the DuplicateGeometry abstract function.
    ''' </summary>
    Overridable Function Duplicate() As IGH_Goo
      ' Copy depth is whatever the derived DuplicateGeometry provides.
      Return DuplicateGeometry()
    End Function

    ''' <summary>
    ''' GH_GeometricGoo types themselves are not capable of being proxied.
    ''' </summary>
    ''' <returns>Always returns Nothing.</returns>
    Overridable Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function

    ''' <summary>
    ''' Calculates the bounding box rectangle for this geometry. Derived classes
    ''' should not override this method. Instead, they should override the
    ''' CalculateBoundingBox() function which is called by this method.
    ''' </summary>
    ReadOnly Property Boundingbox As OnBoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        ' If CalculateBoundingBox returns Nothing, nothing is cached and it is called again on
        ' every access.
        If Not (m_Box Is Nothing) Then Return m_Box
        m_Box = CalculateBoundingBox()
        Return m_Box
      End Get
    End Property

    ''' <summary>
    ''' Translates the geometry instance. Derived classes do not need to override 
    ''' this method.
    ''' </summary>
    ''' <param name="vMove">Translation vector.</param>
    Overridable Sub Translate(ByVal vMove As IOn3dVector) Implements IGH_GeometricGoo.Translate
      ' The move is built as a transform so that derived classes only need to implement Transform.
      Dim xForm As New OnXform
      xForm.Translation(vMove.x, vMove.y, vMove.z)
      ' The returned instance is discarded, so Translate only moves this object when Transform
      ' works in place. A derived Transform that returns a new instance leaves this one unchanged.
      Transform(xForm)
    End Sub
#End Region

#Region " Reference support "
    ''' <summary>
    ''' Default implementation always returns True.
    ''' </summary>
    Overridable ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Default implementation always returns False.
    ''' </summary>
    Overridable Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      Return False
    End Function

    ''' <summary>
    ''' Determines if the instance of GH_GeometricGoo has been provided by reference and if the Reference ID is valid.
    ''' </summary>
    ReadOnly Property IsReferencedGeometry() As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        ' Only tests for a non-empty ID; it does not check that the ID resolves to an object.
        Return (m_UUID <> Guid.Empty)
      End Get
    End Property

    ''' <summary>
    ''' Access to the Grasshopper Server Object UUID.
    ''' </summary>
    Property ReferenceID() As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        Return m_UUID
      End Get
      Set(ByVal value As Guid)
        ' Assigning Guid.Empty makes the instance unreferenced. The bounding box cache is left as
        ' it is.
        m_UUID = value
      End Set
    End Property

    ''' <summary>
    ''' Default implementation initializes the bounding box cache to Nothing.
    ''' </summary>
    Overridable Sub ClearCaches() Implements IGH_Goo.ClearCaches
      ' The next Boundingbox access calls CalculateBoundingBox again.
      m_Box = Nothing
    End Sub

    ''' <summary>
    ''' Default implementation always returns false. Derived classes should override 
    ''' this method.
    ''' </summary>
    Overridable Function CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
      Return False
    End Function

    ''' <summary>
    ''' Default implementation always returns false. Derived classes should override 
    ''' this method.
    ''' </summary>
    Overridable Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      Return False
    End Function
#End Region

#Region " Abstract functions "
    ''' <summary>
    ''' Duplicate a geometric instance. This should be a deep duplication.
    ''' </summary>
    ''' <returns>A new copy of self.</returns>
    Public MustOverride Function DuplicateGeometry() As IGH_GeometricGoo

    ''' <summary>
    ''' Every derived type must supply its own text form.
    ''' </summary>
    Public MustOverride Overrides Function ToString() As String

    ''' <summary>
    ''' Computes a new bounding box of the geometry instance. Inheriting classes
    ''' should never return a bounding box larger than needed, but is acceptable
    ''' to return overly inflated bounding boxes.
    ''' </summary>
    Public MustOverride Function CalculateBoundingBox() As OnBoundingBox

    ''' <summary>
    ''' Transform the geometry given the Transformation. Inheriting classes should
    ''' override this method and return back a transformed geometry instance. Derived 
    ''' classes can by all means transform in place and return themselves, the typing
    ''' only allows for output to be possibly a different type of geometry or to 
    ''' indicate a fatal error by returning Nothing.
    ''' </summary>
    ''' <param name="xForm">Transformation instruction.</param>
    ''' <returns>
    '''   <para>The transformed object (possibly another type).</para>
    '''   <para>If something went wrong during transformation, Nothing should be returned.</para>
    ''' </returns>
    Public MustOverride Function Transform(ByVal xForm As IOnXform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform

    ''' <summary>
    ''' Morph the geometry given the morph instruction. Inheriting classes should
    ''' override this method and return back a morphed geometry instance. Derived 
    ''' classes can by all means transform in place and return themselves, the typing
    ''' only allows for output to be possibly a different type of geometry or to 
    ''' indicate a fatal error by returning Nothing.
    ''' </summary>
    ''' <param name="xMorph">Morphing instruction.</param>
    ''' <returns>
    '''   <para>The transformed object (possibly another type).</para>
    '''   <para>If something went wrong during transformation, Nothing should be returned.</para>
    ''' </returns>
    Public MustOverride Function Morph(ByVal xMorph As IOnSpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph

    ''' <summary>
    ''' Serialization constructor for GH_IO
    ''' </summary>
    ''' <param name="writer">Serialization interface.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public MustOverride Overloads Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

    ''' <summary>
    ''' Deserialization constructor for GH_IO.
    ''' </summary>
    ''' <param name="reader">Deserialization interface.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public MustOverride Overloads Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
#End Region

  End Class

End Namespace
