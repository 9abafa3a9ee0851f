' Wraps the hidden flag, locked flag and viewport of a Rhino object as a Grasshopper model value,
' all held in a nullable-field Attributes structure. ExtractFrom reads Rhino ObjectAttributes and
' hands back one of three shared cached instances for the usual model-space modes, and DisplayName
' recognises those instances by reference. Attributes widens implicitly into a wrapper, so the
' factory code can return structure literals. CastTo and PreferredCast map to and from GH_Boolean,
' read as "visible", and from page viewports. Persistence and script access pass straight through
' to the structure.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display
  <TypeName("Visibility Attributes")>
  <TypeDescription("Rhino object visibility attributes")>
  Public NotInheritable Class GH_ObjectVisibility
    Inherits GH_ModelValue

#Region " Static Members "
    ''' <summary>
    ''' Builds the three cached values once per type. Each Attributes literal becomes a
    ''' GH_ObjectVisibility through the widening operator further down.
    ''' </summary>
    Shared Sub New()
      VisibilityNormal = New Attributes() With {
        .Hidden = False,
        .Locked = False,
        .Viewport = GH_ModelViewport.ModelSpace
      }

      VisibilityHidden = New Attributes() With {
        .Hidden = True,
        .Locked = False,
        .Viewport = GH_ModelViewport.ModelSpace
      }

      VisibilityLocked = New Attributes() With {
        .Hidden = False,
        .Locked = True,
        .Viewport = GH_ModelViewport.ModelSpace
      }
    End Sub

    Private Shared ReadOnly Property VisibilityNormal As GH_ObjectVisibility
    Private Shared ReadOnly Property VisibilityHidden As GH_ObjectVisibility
    Private Shared ReadOnly Property VisibilityLocked As GH_ObjectVisibility

    Friend Shared Function ExtractFrom(attributes As ObjectAttributes, document As RhinoDoc) As GH_ObjectVisibility
      ' Objects inside block definitions get no visibility value at all.
      If attributes.Mode = ObjectMode.InstanceDefinitionObject Then Return Nothing

      If attributes.Space = ActiveSpace.ModelSpace Then
        ' Some optimized short circuits for the most common modes of visibility:
        If attributes.ViewportId = GH_ModelViewport.ModelSpace.Id Then
          ' Any mode other than these three leaves the Select and falls through to build a fresh
          ' value below.
          Select Case attributes.Mode
            Case ObjectMode.Normal
              Return VisibilityNormal
            Case ObjectMode.Hidden
              Return VisibilityHidden
            Case ObjectMode.Locked
              Return VisibilityLocked
          End Select
        End If
      End If

      ' Hidden and Locked are true only when the mode matches exactly, so any other mode gives
      ' both False. A page-space object gets a GH_ModelPageViewport from the document and its
      ' ViewportId. A model-space object whose viewport id is not the model-space one gets
      ' Viewport Nothing.
      Return New Attributes() With {
        .Hidden = (attributes.Mode = ObjectMode.Hidden),
        .Locked = (attributes.Mode = ObjectMode.Locked),
        .Viewport = If(attributes.Space = ActiveSpace.PageSpace,
                       New GH_ModelPageViewport(document, attributes.ViewportId),
                       Nothing)}
    End Function
#End Region

    Public Function ToAttributes() As Attributes
      Return Me._Attributes
    End Function

    Public Sub New()
    End Sub

    Public Sub New(attributes As Attributes)
      Me._Attributes = attributes
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return Me._Attributes
    End Function

    ''' <summary>
    ''' Lists only the flags that are set, one per line and each indented by two spaces. Viewport is
    ''' never included, and with both flags Nothing the result is an empty string.
    ''' </summary>
    Public Function ToDetails() As String
      Return String.Join(Environment.NewLine, New List(Of String) From {
        If(Me.Hidden Is Nothing, Nothing, $"Hidden = {Me.Hidden}"),
        If(Me.Locked Is Nothing, Nothing, $"Locked = {Me.Locked}")
      }.Where(Function(ByVal x As String) Not String.IsNullOrWhiteSpace(x)) _
      .Select(Function(ByVal x As String) $"  {x}"))
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        ' This compares references, not values. A value built elsewhere with the same fields as
        ' VisibilityNormal still reports "Custom", or its viewport's name.
        Return If(ReferenceEquals(Me, VisibilityNormal), "Normal",
               If(ReferenceEquals(Me, VisibilityHidden), "Hidden",
               If(ReferenceEquals(Me, VisibilityLocked), "Locked",
               If(Me.Viewport Is Nothing,
                  "Custom",
                  Me.Viewport.DisplayName))))
      End Get
    End Property

    ''' <summary>
    ''' Nothing means the flag is unspecified. It is not the same as False.
    ''' </summary>
    Public ReadOnly Property Hidden As Boolean?
      Get
        Return Me._Attributes.Hidden
      End Get
    End Property

    Public ReadOnly Property Locked As Boolean?
      Get
        Return Me._Attributes.Locked
      End Get
    End Property

    Public ReadOnly Property Viewport As GH_ModelViewport
      Get
        Return Me._Attributes.Viewport
      End Get
    End Property

    ''' <summary>
    ''' With the parameterless constructor this keeps the default structure, so Hidden, Locked and
    ''' Viewport are all Nothing.
    ''' </summary>
    Private _Attributes As Attributes

    Public Structure Attributes
      Implements GH_ISerializable

#Region " Overrides "
      ''' <summary>
      ''' XOR of the structural hashes of the same three fields Equals compares, so equal values
      ''' hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim cmp = Collections.StructuralComparisons.StructuralEqualityComparer

        Return cmp.GetHashCode(Me.Hidden) Xor
               cmp.GetHashCode(Me.Locked) Xor
               cmp.GetHashCode(Me.Viewport)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim cmp = Collections.StructuralComparisons.StructuralEqualityComparer

        Return cmp.Equals(Me.Hidden, other.Hidden) AndAlso
               cmp.Equals(Me.Locked, other.Locked) AndAlso
               cmp.Equals(Me.Viewport, other.Viewport)
      End Function
#End Region

      Public Property Hidden As Boolean?
      Public Property Locked As Boolean?
      Public Property Viewport As GH_ModelViewport

      ''' <summary>
      ''' Each field is written under its own property name, and Read looks them up under the same
      ''' names. Renaming a property would break files already saved.
      ''' </summary>
      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        Call GH_ModelData.Write(writer, NameOf(Hidden), Me.Hidden)
        Call GH_ModelData.Write(writer, NameOf(Locked), Me.Locked)
        Call GH_ModelData.Write(Of GH_ModelViewport)(writer, NameOf(Viewport), Me.Viewport)

        Return True
      End Function

      Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        Call GH_ModelData.Read(reader, NameOf(Hidden), Me.Hidden)
        Call GH_ModelData.Read(reader, NameOf(Locked), Me.Locked)
        Call GH_ModelData.Read(Of GH_ModelViewport)(reader, NameOf(Viewport), Me.Viewport)

        Return True
      End Function
    End Structure

    ''' <summary>
    ''' Lets Attributes literals be returned wherever a GH_ObjectVisibility is expected, as
    ''' ExtractFrom and PreferredCast do.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ObjectVisibility
      Return New GH_ObjectVisibility(attributes)
    End Operator

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Converts to "visible" as the inverse of Hidden, so an unspecified Hidden gives True.
      If GetType(T).IsAssignableFrom(GetType(GH_Boolean)) Then
        target = CType(CObj(New GH_Boolean(Not Me.Hidden.GetValueOrDefault())), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(GH_ModelPageViewport)) Then
        ' TryCast gives Nothing when the viewport is absent or is not a page viewport, and the
        ' method still returns True.
        target = CType(CObj(TryCast(Me.Viewport, GH_ModelPageViewport)), T)
        Return True
      Else
        Return MyBase.CastTo(target)
      End If
    End Function

    Public Overloads Shared Function PreferredCast(source As Object) As GH_ObjectVisibility
      ' The nullable test also matches a boxed Attributes value.
      If TypeOf source Is Attributes? Then
        Return CType(DirectCast(source, Attributes?).GetValueOrDefault(), GH_ObjectVisibility)
      ElseIf GetType(GH_Boolean).IsAssignableFrom(source.GetType()) Then
        ' A GH_Boolean of True gives Hidden = False, with Locked and Viewport left Nothing.
        Return New Attributes() With {
          .Hidden = Not DirectCast(source, GH_Boolean).Value
        }
      ElseIf GetType(GH_ModelPageViewport).IsAssignableFrom(source.GetType()) Then
        Return New Attributes() With {
          .Viewport = CType(source, GH_ModelPageViewport)
        }
      End If

      ' Any other kind of source yields Nothing.
      Return Nothing
    End Function

    ''' <summary>
    ''' Only the structure is persisted; the cached instances are not tracked. A value read back
    ''' therefore shows as "Custom" or its viewport's name, rather than "Normal".
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return GH_ModelValue.WriteValue(writer, Me._Attributes)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return GH_ModelValue.ReadValue(reader, Me._Attributes)
    End Function
  End Class
End Namespace
