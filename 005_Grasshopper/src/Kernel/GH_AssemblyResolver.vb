' A static helper that hands extra folders and single assembly files to Rhino's runtime assembly
' resolver. The Enabled flag is only stored; neither forwarding method reads it.
#Region "Grasshopper.ico"

Namespace Grasshopper.Kernel
Public NotInheritable Class GH_AssemblyResolver
  ''' <summary>
  ''' Private so the class cannot be instantiated; every member is shared.
  ''' </summary>
  Private Sub New()

  End Sub
  Private Shared m_enabled As Boolean = False
  Public Shared Property Enabled() As Boolean
    Get
      Return m_enabled
    End Get
    Set(ByVal value As Boolean)

      If (m_enabled = value) Then
        Return
      End If

      If (value) Then
        m_enabled = True
      Else
        m_enabled = False
      End If

    End Set
  End Property
  Public Shared Sub AddSearchLocus(ByVal folder As String)

    Rhino.Runtime.AssemblyResolver.AddSearchFolder(folder)

  End Sub
  Public Shared Sub AddSearchNode(ByVal assembly As String)

    Rhino.Runtime.AssemblyResolver.AddSearchFile(assembly)

  End Sub
End Class
End Namespace
#End Region
