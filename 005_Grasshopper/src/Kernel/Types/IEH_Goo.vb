' Declares two wrapper contracts: a serializable value that can duplicate, cast and emit a proxy,
' and a geometric extension that adds transforms, bounding boxes and cache control.
Imports GH_IO
Imports GH_IO.Serialization

Imports System

Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Types

  Public Interface IEH_Goo

    Inherits GH_ISerializable

    Function Duplicate() As IEH_Goo

    Function ToString() As String

    Function EmitProxy() As IEH_GooProxy

    Function CastTo(Of T)(ByRef target As T) As Boolean

    Function CastFrom(ByVal source As Object) As Boolean

  End Interface

  Public Interface IEH_GeometricGoo : Inherits IEH_Goo

    Function DuplicateGeometry() As IEH_GeometricGoo

    Function CalculateBoundingBox() As OnBoundingBox

    ''' <summary>
    ''' Transform and Morph return an IEH_GeometricGoo, while Translate returns nothing.
    ''' </summary>
    Function Transform(ByVal xForm As IOnXform) As IEH_GeometricGoo

    Function Morph(ByVal xMorph As IOnSpaceMorph) As IEH_GeometricGoo

    Sub Translate(ByVal vMove As IOn3dVector)

    Function LoadGeometry() As Boolean

    Sub ClearCaches()

  End Interface

End Namespace
