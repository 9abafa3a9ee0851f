Imports System.Drawing
Imports Eto.Forms
Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Special
Imports Grasshopper.GUI.HTML
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Utility
  ''' <summary>
  ''' Each delegate passes the wrapper that raised it, together with the value that wrapper carries.
  ''' </summary>
  Public Delegate Sub GH_PointRefUVWrapperDelegate(sender As GH_PointRefUV_Wrapper, [ref] As GH_PointRefData)
  ''' <summary>
  ''' Interval, Point3d and Vector3d are RhinoCommon structures passed ByVal, so a handler gets its
  ''' own copy and assigning to the parameter does not reach the wrapper.
  ''' </summary>
  Public Delegate Sub GH_IntervalWrapperDelegate(sender As GH_Interval_Wrapper, interval As Interval)
  ''' <summary>
  ''' The first parameter is typed as the concrete wrapper class rather than Object, so handlers can
  ''' read the sender's members without a cast.
  ''' </summary>
  Public Delegate Sub GH_Point3dWrapperDelegate(sender As GH_Point3d_Wrapper, point As Point3d)
  Public Delegate Sub GH_Vector3dWrapperDelegate(sender As GH_Vector3d_Wrapper, vector As Vector3d)
End Namespace
