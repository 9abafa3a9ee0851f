' Presents a geometric goo wrapper in the property grid. Its text comes from the wrapper's
' ToString, and text parsing is turned off. Validity needs both the base checks and a valid
' wrapped value, and the referenced object ID is shown as a string.
Imports System.Drawing
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Display
Imports GH_IO
Imports GH_IO.Serialization
Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Rhino.UI

Namespace Grasshopper.Kernel.Types
  Public NotInheritable Partial Class GH_GeometricGooWrapper
    Implements IGH_GeometricGoo

    Friend Class GH_GeometricGooProxy
      Inherits GH_GooProxy(Of GH_GeometricGooWrapper)

#Region " Proxy overrides "
      Public Overrides Sub Construct()
      End Sub

      Public Overrides Function ToString() As String
        Return MyCast.ToString()
      End Function

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return False
        End Get
      End Property

      Public Overrides ReadOnly Property Valid As Boolean
        Get
          ' The base validity is checked first, so CObject.Value is only queried once that check
          ' passes.
          If Not MyBase.Valid Then Return False
          Return CObject.Value.IsValid
        End Get
      End Property

#End Region
#Region " Properties "
      Public ReadOnly Property ReferenceID As String
        Get
          Return CObject.Value.ReferenceID.ToString()
        End Get
      End Property


#End Region
    End Class
  End Class
End Namespace
