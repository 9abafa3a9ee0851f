Imports System
Imports Rhino.Geometry

Imports GH_IO.Serialization

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel
''' <summary>
''' Derive from this class when implementing persistent params that
''' can have their data loaded and unloaded.
''' </summary>
''' <typeparam name="T"></typeparam>
Public MustInherit Class GH_PersistentReferenceParam(Of T As {Class, IGH_ReferencedData})
  Inherits GH_PersistentParam(Of T)

  Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
    End Get
  End Property

  ''' <summary>
  ''' Gets the full name of the type (note, not the ASSEMBLY QUALIFIED name).
  ''' </summary>
  Public Overrides ReadOnly Property [TypeName] As String
    Get
      ' Uses the TypeNameAttribute on the data type when present. Otherwise it falls back to the
      ' base name.
      Dim nametag As TypeNameAttribute = System.Reflection.CustomAttributeExtensions.GetCustomAttribute(Of TypeNameAttribute)(Me.Type)
      If nametag IsNot Nothing Then
        Return nametag.TypeName
      End If
      Return MyBase.TypeName
    End Get
  End Property


  ''' <summary>
  ''' Create a new reference base instance.
  ''' </summary>
  ''' <param name="nTag">Name and description of the new param.</param>
  Protected Sub New(ByVal nTag As GH_InstanceDescription)
    MyBase.New(nTag)
  End Sub

  ''' <summary>
  ''' Computes new instances of type T.
  ''' </summary>
  ''' <returns>A new instance of type T.</returns>
  Protected Overrides Function InstantiateT() As T
    ' Abstract classes and interfaces cannot be instantiated, so this returns Nothing instead of
    ' letting Activator throw. Any other T needs a public parameterless constructor.
    If GetType(T).IsAbstract Or GetType(T).IsInterface Then
      Return Nothing
    End If

    Return Activator.CreateInstance(Of T)()
  End Function

  Protected Overrides Sub OnVolatileDataCollected()
    ' Referenced data is loaded before the base handler runs, so anything that reacts to
    ' collection sees loaded geometry.
    LoadVolatileReferencedData()
    MyBase.OnVolatileDataCollected()
  End Sub

  Public Overrides Sub ClearData()
    ' The base clear runs first. The referenced geometry of the persistent items is then unloaded,
    ' with null entries skipped.
    MyBase.ClearData()

    If Me.PersistentDataCount = 0 Then
      Return
    End If

    For Each item As IGH_Goo In Me.PersistentData
      If item Is Nothing Then
        Continue For
      End If

      item.UnloadReferencedData()
    Next
  End Sub

End Class
End Namespace
