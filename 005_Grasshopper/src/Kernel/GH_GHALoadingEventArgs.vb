' Wraps one GH_AssemblyInfo as event data; each read-only property reads through to the wrapped
' info on every call instead of keeping its own copy.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Reflection

Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Represents a generic GHA-Loading event.
  ''' </summary>
  Public Class GH_GHALoadingEventArgs
    Inherits EventArgs
    Private ReadOnly _info As GH_AssemblyInfo

    ''' <summary>
    ''' Friend, so only code in this assembly can create these args; info is stored as given and
    ''' must be non-null for any property to be read.
    ''' </summary>
    Friend Sub New(info As GH_AssemblyInfo)
      _info = info
    End Sub

    Public ReadOnly Property Name As String
      Get
        Return _info.Name
      End Get
    End Property

    Public ReadOnly Property Icon As Bitmap
      Get
        Return _info.Icon
      End Get
    End Property

    Public ReadOnly Property Id As Guid
      Get
        Return _info.Id
      End Get
    End Property

    Public ReadOnly Property FileName As String
      Get
        ' FileName comes from the info's Location value.
        Return _info.Location
      End Get
    End Property

    Public ReadOnly Property Assembly As Assembly
      Get
        Return _info.Assembly
      End Get
    End Property

    Public ReadOnly Property LoadingMechanism As GH_LoadingMechanism
      Get
        Return _info.LoadingMechanism
      End Get
    End Property

  End Class
End Namespace
