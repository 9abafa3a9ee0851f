' Defines a hidden eight-variable function component whose behaviour comes from
' Component_AbstractFunction; this class supplies only the variable names, icon and identity.
Imports System
Imports Grasshopper.Kernel

Namespace EquationComponents

  Public Class Component_Function_ABCD_WXYZ
    Inherits Component_AbstractFunction

    Sub New()
      MyBase.New("F8", "F(a,b,c,d,w,x,y,z)", "A function of eight variables; {a,b,c,d,w,x,y,z}.")
    End Sub
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property InputVariableNames() As String()
      Get
        ' These eight names match the variables listed in the constructor's description, in the
        ' same order.
        Return New String() {"a", "b", "c", "d", "w", "x", "y", "z"}
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_F8
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{F2A97AC6-4F11-4c81-834D-50ECD782675C}")
      End Get
    End Property

  End Class
End Namespace
