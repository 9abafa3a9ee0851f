Imports System

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Allows to define UI visibility of properties in the GH Component Propertygrid.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=False)>
  Public Class HiddenPropertyAttribute
    Inherits Attribute
    ''' <summary>
    ''' The attribute carries no data; only its presence on a property matters.
    ''' </summary>
    Public Sub New()
    End Sub
  End Class
End Namespace
