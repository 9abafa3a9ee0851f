Imports System.Drawing
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display
Imports GH_IO
Imports GH_IO.Serialization
Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Utility
Imports Grasshopper.Kernel.Parameters
Imports System.ComponentModel
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Point
    Implements IGH_GeometricGoo
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_QuickCast
    Implements IGH_GeometricGooWithObjRef

    Public Class GH_PointProxy
      Inherits GH_GooProxy(Of GH_Point)


      Public Overrides Sub Construct()
      End Sub

      ''' <summary>
      ''' This handles the wrapper built in UVParameterRatio; it ignores the sender and passes the
      ''' updated reference data to CObject.ChangeReferenceData.
      ''' </summary>
      Protected Sub SrfRefChanged(sender As GH_PointRefUV_Wrapper, ref As GH_PointRefData)
        CObject.ChangeReferenceData(ref)
      End Sub

#Region " Properties "
      <Description("Point references an object in Rhino."), Category("Reference")>
      Public ReadOnly Property Referenced As Boolean
        Get
          Return CObject.ReferenceID <> Guid.Empty
        End Get
      End Property

      <Description("Object Reference ID"), Category("Reference"), DisplayName("Reference object ID")>
      Public ReadOnly Property ReferenceID As String
        Get
          Return CObject.ReferenceID.ToString()
        End Get
      End Property

      <Description("Reference Type"), Category("Reference"), DisplayName("Reference type")>
      Public ReadOnly Property ReferenceType As String
        Get
          Return CObject.ReferenceType.ToString()
        End Get
      End Property

      <Description("Reference distance along curve or edge. Only applies when point is a curve or edge reference."), Category("Reference")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property Distance As String
        Get
          Return GH_Math.DoubleToString(CObject.Distance)
        End Get
        Set(value As String)
          Dim v As Double
          ' The text is parsed with GH_Conversion.Both, unlike the coordinate setters, which use
          ' Secondary. A failed parse returns without touching Distance.
          If Not GH_Convert.ToDouble(value, v, GH_Conversion.Both) Then Return
          CObject.Distance = v
        End Set
      End Property

      <Description("Reference parameter ratio along curve or edge domain. Only applies when point is a curve or edge reference."), Category("Reference"), DisplayName("Ratio (t)")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property TParameterRatio As String
        Get
          Return GH_Math.DoubleToString(CObject.TCurveParam)
        End Get
        Set(value As String)
          Dim v As Double
          ' A failed parse leaves TCurveParam as it was.
          If Not GH_Convert.ToDouble(value, v, GH_Conversion.Both) Then Return
          CObject.TCurveParam = v
        End Set
      End Property

      <[Description]("Reference parameter ratio along surface uv domain. Only applies when point is a surface reference."), Category("Reference"), DisplayName("Ratio (uv)")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public ReadOnly Property UVParameterRatio As GH_PointRefUV_Wrapper
        Get
          ' CObject converts to GH_PointRefData here. Each read of the property builds a new
          ' wrapper and subscribes SrfRefChanged to it, so edits in the expanded uv entry flow
          ' back to the point.
          Dim ref As GH_PointRefData = CObject
          Dim w As New GH_PointRefUV_Wrapper(ref)

          AddHandler w.RefChanged, AddressOf SrfRefChanged
          Return w
        End Get
      End Property

      <Description("X-coordinate"), Category("Geometry")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property X As String
        Get
          Return GH_Math.DoubleToString(CObject.Value.X)
        End Get
        Set(value As String)
          Dim v As Double
          If GH_Convert.ToDouble(value, v, GH_Conversion.Secondary) Then
            ' Point3d is a structure, so a new point is built from the parsed value plus the
            ' current Y and Z and then assigned whole. For example, entering "4" on (1, 2, 3)
            ' gives (4, 2, 3).
            CObject.Value = New Point3d(v, CObject.Value.Y, CObject.Value.Z)
          End If
        End Set
      End Property

      <Description("Y-coordinate"), Category("Geometry")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property Y As String
        Get
          Return GH_Math.DoubleToString(CObject.Value.Y)
        End Get
        Set(value As String)
          Dim v As Double
          If GH_Convert.ToDouble(value, v, GH_Conversion.Secondary) Then
            ' The point is rebuilt the same way as for X, keeping the current X and Z.
            CObject.Value = New Point3d(CObject.Value.X, v, CObject.Value.Z)
          End If
        End Set
      End Property

      <Description("Z-coordinate"), Category("Geometry")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property Z As String
        Get
          Return GH_Math.DoubleToString(CObject.Value.Z)
        End Get
        Set(value As String)
          Dim v As Double
          If GH_Convert.ToDouble(value, v, GH_Conversion.Secondary) Then
            ' The point is rebuilt the same way, keeping the current X and Y.
            CObject.Value = New Point3d(CObject.Value.X, CObject.Value.Y, v)
          End If
        End Set
      End Property

#End Region
    End Class


  End Class

End Namespace
