' Wraps a Grasshopper number slider or a parameter so that its text form is the wrapped object's
' nickname, with a fixed placeholder when the object is Nothing.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Special

''' <summary>
''' The slider field is public and can be replaced later; ToString reads it on each call.
''' </summary>
Public Class SliderWrapper
    Public slider As GH_NumberSlider

#Region "Constructors"

    Public Sub New(ByVal local_slider As GH_NumberSlider)
        Me.slider = local_slider
    End Sub

#End Region

    Public Overrides Function ToString() As String
        If Me.slider Is Nothing Then Return "blank slider"

        Return Me.slider.NickName
    End Function
End Class

Public Class ParamWrapper
    Public param As IGH_Param

#Region "Constructors"

    Public Sub New(ByVal local_param As IGH_Param)
        Me.param = local_param
    End Sub

#End Region

    Public Overrides Function ToString() As String
        If Me.param Is Nothing Then Return "blank param"

        Return Me.param.NickName
    End Function
End Class
