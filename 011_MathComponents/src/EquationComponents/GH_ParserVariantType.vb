' Wraps an expression-parser variant so it can travel through Grasshopper parameters as goo. The
' constructors and Duplicate pass the wrapped variant through the variant's own Duplicate call,
' and a null Value is the only invalid state. Casting in goes through GH_Convert.ToVariant and
' stores the result directly. Casting out hands back the stored variant itself.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions

Namespace EquationComponents

  Public Class GH_ParserVariantType
    Inherits Grasshopper.Kernel.Types.GH_Goo(Of GH_Variant)

    Public Sub New()
    End Sub

    Public Sub New(ByVal var As Grasshopper.Kernel.Expressions.GH_Variant)

      If var Is Nothing Then
        Value = Nothing
      Else
        Me.Value = var.Duplicate()
      End If
    End Sub

    ''' <summary>
    ''' Chains to the variant constructor, so copying a wrapper also runs the variant's Duplicate
    ''' call.
    ''' </summary>
    Public Sub New(ByVal var As GH_ParserVariantType)
      Me.New(var.Value)
    End Sub

    Public Overrides Function Duplicate() As Grasshopper.Kernel.Types.IGH_Goo
      Return Me.DuplicateVariant()
    End Function

    Public Function DuplicateVariant() As GH_ParserVariantType
      Return New GH_ParserVariantType(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return Not Me.Value Is Nothing
      End Get
    End Property

    Public Overrides Function ToString() As String
      If Me.Value Is Nothing Then
        Return "Null"
      End If
      ' Shows the variant's type, then its text, for example "Type: text"; a null Value shows
      ' "Null" instead.
      Return String.Format("{0}: {1}", Me.Value.Type, Me.Value.ToString())
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Variant type used in Grasshopper expressions"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Variant"
      End Get
    End Property

    ''' <summary>
    ''' When the converter yields Nothing, the method returns False and leaves the current Value
    ''' unchanged.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Dim v As GH_Variant = Grasshopper.Kernel.GH_Convert.ToVariant(source)
      If v Is Nothing Then
        Return False
      End If

      Me.Value = v
      Return True
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' This succeeds only when T is GH_Variant or a base of it, such as Object. A null Value
      ' still returns True and sets target to Nothing.
      If GetType(T).IsAssignableFrom(GetType(GH_Variant)) Then
        target = CType(DirectCast(Me.Value, Object), T)
        Return True
      End If

      Return False
    End Function

  End Class
End Namespace
