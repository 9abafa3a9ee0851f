Imports System.ComponentModel
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Collections
Imports System
Imports System.Drawing
Imports GH_IO
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Material
    Inherits GH_Goo(Of DisplayMaterial)

    ''' <summary>
    ''' Property-grid proxy for a display material. DisplayMaterial is a class, so setters change
    ''' CObject.Value in place rather than a copy.
    ''' </summary>
    Public Class GH_Material_Proxy
      Inherits GH_GooProxy(Of GH_Material)
      Public Sub New()
        MyBase.New()
      End Sub

      ''' <summary>
      ''' Category groups this row under Channels in the property grid, and RefreshProperties.All
      ''' makes the grid re-read every row after an edit so the other rows match the shared
      ''' material.
      ''' </summary>
      <[Description]("Colour of the diffuse channel")>
      <Category("Channels")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property Diffuse() As Color
        Get
          ' Reads from the wrapped material on each call and keeps no copy, so the row shows the
          ' colour as it is now.
          Return CObject.Value.Diffuse
        End Get
        Set(value As Color)
          ' The new colour lands on the same DisplayMaterial the goo holds, so anything else that
          ' refers to that instance sees it too.
          CObject.Value.Diffuse = value
        End Set
      End Property

      <[Description]("Colour of the specular highlight")>
      <Category("Channels")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property Specular() As Color
        Get
          Return CObject.Value.Specular
        End Get
        Set(value As Color)
          ' Like the other colour setters, this one does no checking and passes the colour through
          ' as given.
          CObject.Value.Specular = value
        End Set
      End Property

      <[Description]("Colour of the emission channel")>
      <Category("Channels")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property Emission() As Color
        Get
          ' Emission is read live like Diffuse and Specular, so an edit made elsewhere shows after
          ' the next refresh.
          Return CObject.Value.Emission
        End Get
        Set(value As Color)
          CObject.Value.Emission = value
        End Set
      End Property

      ''' <summary>
      ''' The setter passes the value through unchanged; nothing here holds it to the 0 to 1 range.
      ''' </summary>
      <[Description]("Amount of transparency ({0.0 = opaque} to {1.0 = transparent})")>
      <Category("Properties")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property Transparency() As Double
        Get
          ' Reads the value as stored, so a value outside 0 to 1 set elsewhere is shown unchanged.
          Return CObject.Value.Transparency
        End Get
        Set(value As Double)
          CObject.Value.Transparency = value
        End Set
      End Property

      ''' <summary>
      ''' Unlike Transparency, the description here states no range, and the setter below checks
      ''' nothing.
      ''' </summary>
      <[Description]("Shinyness of the material")>
      <Category("Properties")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property Shine() As Double
        Get
          Return CObject.Value.Shine
        End Get
        Set(value As Double)
          CObject.Value.Shine = value
        End Set
      End Property

      ''' <summary>
      ''' Read-only; the grid can show this flag but not change it.
      ''' </summary>
      <[Description]("True if the shader is an RDK Reference")>
      <DisplayName("RDK Reference")>
      <Category("Properties")>
      Public ReadOnly Property IsRDKMaterial() As Boolean
        Get
          ' With no setter and no RefreshProperties attribute, this row only reflects the
          ' material's flag and never triggers a refresh of the grid.
          Return CObject.Value.IsRdkMaterial
        End Get
      End Property

    End Class
  End Class
End Namespace
