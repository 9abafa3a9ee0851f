' Generic base for parameters holding model data. It shows a generic icon and takes its type name
' from a TypeNameAttribute on Type when one is present, otherwise falling back to the base name.
' New values of T come from its parameterless constructor.
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Represents a Grasshopper parameter whose type is constrained to
  ''' <typeparamref name="T"/>, which must derive from <see cref="IGH_ModelData" />.
  ''' </summary>
  Public MustInherit Class ModelDataParam(Of T As {Class, IGH_ModelData})
    Inherits GH_Param(Of T)

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Dim attribute = Reflection.CustomAttributeExtensions.GetCustomAttribute(Of TypeNameAttribute)(Type)
        Return If(attribute?.TypeName, MyBase.TypeName)
      End Get
    End Property

    Protected Sub New(nTag As GH_InstanceDescription)
      MyBase.New(nTag)
    End Sub

    Protected Overrides Function InstantiateT() As T
      ' Abstract or interface types yield Nothing. A concrete T without a public parameterless
      ' constructor makes CreateInstance throw.
      If GetType(T).IsAbstract Or GetType(T).IsInterface Then Return Nothing
      Return Activator.CreateInstance(Of T)()
    End Function

  End Class
End Namespace
