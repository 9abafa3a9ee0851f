' Generic parameter base for model data that shows a generic icon. It takes its type name from a
' TypeName attribute on the data type when one exists. It creates default values only for concrete
' types.
Imports System.Drawing
Imports System.Reflection
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params
  Public MustInherit Class GH_ModelDataParam(Of T As {Class, IGH_ModelData})
    Inherits GH_Param(Of T)

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Dim nameAttribute As TypeNameAttribute = Me.Type.GetCustomAttribute(Of TypeNameAttribute)()
        ' With no TypeName attribute, the base type name is used.
        Return If(nameAttribute?.TypeName, MyBase.TypeName)
      End Get
    End Property

    Protected Sub New(ByVal nTag As GH_InstanceDescription)
      MyBase.New(nTag)
    End Sub

    Protected Overrides Function InstantiateT() As T
      ' Abstract classes and interfaces cannot be instantiated, so Nothing is returned. Any other
      ' T needs a public parameterless constructor for Activator to succeed.
      If GetType(T).IsAbstract Or GetType(T).IsInterface Then
        Return Nothing
      Else
        Return Activator.CreateInstance(Of T)()
      End If
    End Function
  End Class
End Namespace
