Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Utility
  ''' <summary>
  ''' Cannot be instantiated. It only groups the shared axis helpers.
  ''' </summary>
  Public MustInherit Class GH_OnPlaneModifier
    Private Sub New()
    End Sub
    Public Shared Sub Set_X(ByVal P As OnPlane, ByVal x_axis As On3dVector)
      ' Orient plan to specific x axis. We use the current z axis to compute the required y axis
      Dim y_axis As On3dVector = OnUtil.ON_CrossProduct(P.zaxis, x_axis)
      ' z is rebuilt from x and y, so all three axes end up perpendicular, and x keeps its given
      ' direction. If x is parallel to the old z axis, y comes out zero.
      Dim z_axis As On3dVector = OnUtil.ON_CrossProduct(x_axis, y_axis)
      ' Unitize acts on the vector that was passed in, so the caller's x_axis is normalised too.
      x_axis.Unitize()
      y_axis.Unitize()
      z_axis.Unitize()

      P.xaxis = x_axis
      P.yaxis = y_axis
      P.zaxis = z_axis
      P.UpdateEquation()
    End Sub
    Public Shared Sub Set_Y(ByVal P As OnPlane, ByVal y_axis As On3dVector)
      ' Orient plan to specific y axis. We use the current z axis to compute the required x axis
      Dim x_axis As On3dVector = OnUtil.ON_CrossProduct(y_axis, P.zaxis)
      Dim z_axis As On3dVector = OnUtil.ON_CrossProduct(x_axis, y_axis)
      x_axis.Unitize()
      y_axis.Unitize()
      z_axis.Unitize()

      P.xaxis = x_axis
      P.yaxis = y_axis
      P.zaxis = z_axis
      P.UpdateEquation()
    End Sub
    Public Shared Sub Set_Z(ByVal P As OnPlane, ByVal z_axis As On3dVector)
      ' Orient plan to specific z axis. We use the current y axis to compute the required x axis
      Dim x_axis As On3dVector = OnUtil.ON_CrossProduct(P.yaxis, z_axis)
      Dim y_axis As On3dVector = OnUtil.ON_CrossProduct(z_axis, x_axis)

      x_axis.Unitize()
      y_axis.Unitize()
      z_axis.Unitize()

      P.xaxis = x_axis
      P.yaxis = y_axis
      P.zaxis = z_axis
      P.UpdateEquation()
    End Sub
  End Class
End Namespace
