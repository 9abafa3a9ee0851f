' Wraps a Rhino display mode choice as Grasshopper data. A nested Attributes holds an integer
' Source and a GH_ModelDisplayMode Value, and the outer class exposes both read-only. Source 0 is
' labelled "By View", and Source 1 carries the object's own mode. The converters from
' DisplayModeDescription or GH_ModelDisplayMode, and CastFrom given a mode, all build Attributes
' with Source 1, while a null cast source resets to Source 0. Attributes supplies the label,
' equality and serialization; it omits Source 0 on write and restores it as the default on read.
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes

Imports Rhino.DocObjects
Imports Rhino.Display

Imports GH_IO
Imports GH_IO.Types
Imports GH_IO.Serialization


Namespace Grasshopper.Rhinoceros.Display

  <TypeName("Display Mode")>
  <TypeDescription("Rhino object display Mode")>
  Public NotInheritable Class GH_ObjectDisplayMode : Inherits GH_ModelData

#Region " BASE CLASSS "

    ''' <summary>
    ''' Shared by every parameterless instance and returned by DefaultAttributes, so in-place
    ''' changes would reach all of them.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary> Gets a clone of the internal attributes. </summary>
    Public Function ToAttributes() As Attributes

      ' Returns a clone instead of the stored object, which may be the shared _DefaultAttribs.
      Return DirectCast(Attribs.Clone, Attributes)

    End Function

    ''' <summary> The internal attributes. </summary>
    Protected Shadows Property Attribs As Attributes
      Get

        ' DirectCast throws if the base storage holds an attributes object of another type.
        Return DirectCast(MyBase.Attribs, Attributes)

      End Get
      Set(value As Attributes)

        MyBase.Attribs = value

      End Set
    End Property

    ''' <summary> The default attributes. </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get

        Return _DefaultAttribs

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.Source"/>
    Public ReadOnly Property Source As Integer
      Get

        Return Attribs.Source

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.Value"/>
    Public ReadOnly Property Value As GH_ModelDisplayMode
      Get

        Return Attribs.Value

      End Get
    End Property

#End Region

#Region " CONSTRUCTORS "

    ''' <summary> Creates a new instance of this data class. </summary>
    Public Sub New()

      ' Every parameterless instance starts on the same shared attributes object.
      MyBase.New(_DefaultAttribs)

    End Sub

    ''' <summary> Creates a new instance of this data class. </summary>
    Public Sub New(attributes As Attributes)

      MyBase.New(CType(attributes, GH_ModelData.Attributes))

    End Sub

#End Region

#Region " CODERS "

    ''' <summary> Converts
    ''' <see cref="Attributes"/> to <see cref="GH_ObjectDisplayMode"/>.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ObjectDisplayMode

      ' A null Attributes converts to a null goo rather than a default instance.
      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectDisplayMode(attributes)

    End Operator

    ''' <summary> Converts
    ''' <see cref="DisplayModeDescription"/> to <see cref="GH_ObjectDisplayMode"/>.
    ''' </summary>
    Public Shared Widening Operator CType(mode As DisplayModeDescription) As GH_ObjectDisplayMode

      ' A null description yields a null goo; otherwise it is converted to GH_ModelDisplayMode and
      ' stored with Source 1.
      If mode Is Nothing Then Return Nothing
      Return CType(New Attributes With {.Source = 1,
        .Value = CType(mode, GH_ModelDisplayMode)
      }, GH_ObjectDisplayMode)

    End Operator

    ''' <summary> Converts
    ''' <see cref="GH_ModelDisplayMode"/> to <see cref="GH_ObjectDisplayMode"/>.
    ''' </summary>
    Public Shared Widening Operator CType(mode As GH_ModelDisplayMode) As GH_ObjectDisplayMode

      If mode Is Nothing Then Return Nothing
      Return CType(New Attributes With {.Source = 1,
        .Value = mode
      }, GH_ObjectDisplayMode)

    End Operator

    ''' <summary> Cast from any source to this instance. </summary>
    ''' <param name="source"></param>
    Protected Overrides Function CastFrom(source As Object) As Boolean

      ' TryCast matches only GH_ModelDisplayMode and its subtypes; anything else falls through to
      ' the checks below.
      Dim mode As GH_ModelDisplayMode = TryCast(source, GH_ModelDisplayMode)

      If mode IsNot Nothing Then

        Attribs = New Attributes With {.Source = 1,
          .Value = mode
        }
        Return True

      End If

      ' Nothing resets to Source 0 with no Value. Any other source goes to the base class.
      If source Is Nothing Then

        Attribs = New Attributes With {.Source = 0,
          .Value = Nothing
        }
        Return True

      End If

      Return MyBase.CastFrom(source)

    End Function

#End Region

    ''' <summary> Data attributes for this class. </summary>
    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

#Region " UI STR. "

      ''' <inheritdoc cref="Attributes.ToString()"/>
      Public Overrides Function ToString() As String

        ' Source 1 with no Value shows "By Object", and Source 1 with a mode shows that mode's
        ' Name; any Source other than 0 or 1 gives Nothing.
        Select Case Source
          Case 0 : Return "By View"
          Case 1
            If Value Is Nothing Then Return "By Object"
            Return Value.Name
          Case Else : Return Nothing
        End Select

      End Function

#End Region

      ''' <inheritdoc cref="Attributes.Source"/>
      Public Property Source As Integer

      ''' <inheritdoc cref="Attributes.Value"/>
      Public Property Value As GH_ModelDisplayMode

#Region " HASH/EQU. "

      ''' <inheritdoc cref="Attributes.GetHashCode()"/>
      Public Overrides Function GetHashCode() As Integer

        ' Hashes on Value when present and on Source otherwise; equal Attributes share both
        ' fields, so they hash alike.
        If Value IsNot Nothing Then

          Return Value.GetHashCode

        Else

          Return Source.GetHashCode

        End If

      End Function

      ''' <inheritdoc cref="Attributes.Equals(Object)"/>
      Public Overrides Overloads Function Equals(other As Object) As Boolean

        Return Equals(TryCast(other, Attributes))

      End Function

      ''' <inheritdoc cref="System.IEquatable(Of T).Equals(T)"/>
      Public Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals

        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        ' The two-argument Equals is Object.Equals, so two Nothing Values compare equal and
        ' non-null Values use their own Equals.
        Return Equals(Me.Source, other.Source) AndAlso
               Equals(Me.Value, other.Value)

      End Function

#End Region

#Region " SERIALIZATION "

      ''' <inheritdoc cref="Attributes.ToGoo"/>
      Public Overrides Function ToGoo() As IGH_Goo

        Return New GH_ObjectDisplayMode(Me)

      End Function

      ''' <inheritdoc cref="Attributes.Write(GH_IWriter)"/>
      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

        If Not MyBase.Write(writer) Then Return False

        ' Source 0 is what Read falls back to when the key is missing, so it is not written.
        If Not Source = 0 Then writer.SetInt32("Source", Source)

        ' Value is handed to the GH_ModelData helper in every state, including Nothing.
        GH_ModelData.Write(writer, "Value", Value)
        Return True

      End Function

      ''' <inheritdoc cref="Attributes.Read(GH_IReader)"/>
      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

        If Not MyBase.Read(reader) Then Return False

        Dim sourceValue As Integer
        If reader.TryGetInt32("Source", sourceValue) Then

          Me.Source = sourceValue

        Else

          Me.Source = 0

        End If

        ' Value is read back through the same GH_ModelData helper and under the same key that
        ' Write used.
        GH_ModelData.Read(reader, "Value", Value)
        Return True

      End Function

#End Region

    End Class

  End Class

End Namespace
