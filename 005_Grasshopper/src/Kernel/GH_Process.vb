' Exposes read-only statistics about the process running this code, all read from one Process
' object captured at type initialization. The private constructor leaves the shared properties as
' the only way to use it.
Namespace Grasshopper.Kernel
  Public NotInheritable Class GH_Process
    ''' <summary>
    ''' Captured once when the type initializes, and every property reads from this one object, so
    ''' each reports on the host process.
    ''' </summary>
    Private Shared _proc As Process = System.Diagnostics.Process.GetCurrentProcess()

    ''' <summary>
    ''' Private so that no instances are created and only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Handle As IntPtr
      Get
        Return _proc.Handle
      End Get
    End Property

    Public Shared ReadOnly Property Name As String
      Get
        Return _proc.MainModule.ModuleName
      End Get
    End Property

    Public Shared ReadOnly Property HasExited As Boolean
      Get
        Return _proc.HasExited
      End Get
    End Property

    Public Shared ReadOnly Property PrivateBytes As Long
      Get
        Return _proc.PrivateMemorySize64
      End Get
    End Property

    Public Shared ReadOnly Property PeakPrivateBytes As Long
      Get
        Return _proc.PeakPagedMemorySize64
      End Get
    End Property

    Public Shared ReadOnly Property WorkingSet As Long
      Get
        Return _proc.WorkingSet64
      End Get
    End Property

    Public Shared ReadOnly Property MaxWorkingSet As Long
      Get
        ' MaxWorkingSet is an IntPtr, and ToInt64 widens it to the Long this property returns.
        Return _proc.MaxWorkingSet.ToInt64()
      End Get
    End Property

    Public Shared ReadOnly Property HandleCount As Integer
      Get
        Return _proc.HandleCount
      End Get
    End Property
  End Class
End Namespace
