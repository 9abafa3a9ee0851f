' Base class for data items. Subclasses must supply Duplicate and ToString, and every other
' IGH_Goo member has a permissive default. The validity flag drives the explanation text, type
' names fall back to the runtime class name, and casting and serialisation default to doing
' nothing.
Namespace Grasshopper.Kernel.Types
Public MustInherit Class GH_Goo
    Implements IGH_Goo

#Region "Abstract members"
    Public MustOverride Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
    Public MustOverride Overrides Function ToString() As String Implements IGH_Goo.ToString
#End Region

#Region "Virtual members"
    Public Overridable ReadOnly Property TypeName() As String Implements IGH_Goo.TypeName
        Get
            ' Uses the runtime type's name, so each subclass reports its own class name without
            ' overriding this.
            Return Me.GetType().Name
        End Get
    End Property

    Public Overridable ReadOnly Property TypeDescription() As String Implements IGH_Goo.TypeDescription
        Get
            Return TypeName
        End Get
    End Property

    Public Overridable ReadOnly Property IsValidWhyNot() As String Implements IGH_Goo.IsValidWhyNot
        Get
            If IsValid Then Return String.Empty
            ' For example, an invalid instance whose TypeName is GH_Foo yields "This GH_Foo is not
            ' valid.", while a valid one yields an empty string.
            Return String.Format("This {0} is not valid.", TypeName)
        End Get
    End Property

    Public Overridable Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
        ' By default a script sees the goo itself, not an unwrapped value.
        Return Me
    End Function

    Public Overridable Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
        Return Nothing
    End Function

    Public Overridable ReadOnly Property IsValid() As Boolean Implements IGH_Goo.IsValid
        Get
            Return True
        End Get
    End Property

    Public Overridable Function CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
        ' Returning False declines every conversion until a subclass overrides it.
        Return False
    End Function

    Public Overridable Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
        Return False
    End Function
#End Region

#Region "Serialization"
    Public Overridable Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements IGH_Goo.Read
        ' Reads and writes nothing and reports success, so a subclass with state must override
        ' both Read and Write to persist it.
        Return True
    End Function

    Public Overridable Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements IGH_Goo.Write
        Return True
    End Function
#End Region

End Class
End Namespace
