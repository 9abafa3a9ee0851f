Namespace Grasshopper.GUI.Script

  ''' <summary>
  ''' Stores references to custom libraries that need to be included
  ''' when a script is executed, either as a file path or as a
  ''' loaded assembly reference.
  ''' </summary>
  Public Class GH_CustomReference
#Region " Constructors "

    ''' <summary>
    ''' Creates a new (valid) GH_CustomReference instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new (valid) GH_CustomReference instance.
    ''' </summary>
    ''' <param name="path">File path reference.</param>
    ''' <param name="assembly">Live assembly reference.</param>
    Public Sub New(ByVal path As String, ByVal assembly As System.Reflection.Assembly)
      ' Both values are stored as given, without checks. Either may be Nothing, and the
      ' parameterless constructor leaves both as Nothing.
      Me.m_path = path
      Me.m_assembly = assembly
    End Sub

#End Region

#Region " Private Members "

    Private m_path As String
    Private m_assembly As System.Reflection.Assembly

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Returns the File path reference option of this custom reference.
    ''' </summary>
    Public Property Path() As String
      Get
        ' Independent of Assembly. Setting one does not change or clear the other.
        Return m_path
      End Get
      Set(ByVal value As String)
        m_path = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the Live assembly reference option of this custom reference.
    ''' </summary>
    Public Property Assembly() As System.Reflection.Assembly
      Get
        Return m_assembly
      End Get
      Set(ByVal value As System.Reflection.Assembly)
        m_assembly = value
      End Set
    End Property

#End Region

  End Class

End Namespace
