' Defines an internal attribute that attaches a type name string to a class or interface. The
' constructor stores the name once and the TypeName property reads it back; derived classes
' inherit the attribute.
Imports System
Imports System.Drawing.Bitmap

Namespace Grasshopper.Kernel.Types

    ''' <summary>
    ''' Defines a real TypeName attribute.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface, Inherited:=True)>
    Friend NotInheritable Class TypeNameAttribute
        Inherits Attribute

        ''' <summary>
        ''' Assigned only in the constructor and has no setter, so the name is fixed for each
        ''' declaration.
        ''' </summary>
        Private _TypeName As String
        Public Sub New(ByVal typeName As String)
            _TypeName = typeName
        End Sub
        Public ReadOnly Property TypeName() As String
            Get
                Return _TypeName
            End Get
        End Property
    End Class

End Namespace
