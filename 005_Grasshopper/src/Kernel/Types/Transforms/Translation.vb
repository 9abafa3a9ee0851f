Imports GH_IO.Serialization
Imports Rhino.Geometry
Namespace Grasshopper.Kernel.Types.Transforms
  ''' <summary>
  ''' Moves geometry by TranslationVector.
  ''' </summary>
  Public Class Translation
    Implements ITransform

#Region "Members"
    ''' <summary>
    ''' The only state of the class: ToMatrix, ToString, Reverse, Duplicate and Write all read it,
    ''' while the property setter and Read replace it.
    ''' </summary>
    Private m_translation As Vector3d
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Vector3d is a structure, so the vector starts at (0,0,0) here and ToMatrix gives a move that
    ''' leaves geometry in place until the vector is set or Read runs.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal translation As Vector3d)
      m_translation = translation
    End Sub
#End Region

#Region "Interface"
    ''' <summary>
    ''' Because Vector3d is a value type, the copy holds its own vector, and later setting
    ''' TranslationVector on one object does not change the other.
    ''' </summary>
    Public Function Duplicate() As ITransform Implements ITransform.Duplicate
      Return New Translation(m_translation)
    End Function
    Public Function Reverse() As ITransform Implements ITransform.Reverse
      ' Negating the vector moves geometry back.
      Return New Translation(-TranslationVector)
    End Function
#End Region

#Region "Properties"
    Property TranslationVector As Vector3d
      Get
        Return m_translation
      End Get
      Set(ByVal value As Vector3d)
        m_translation = value
      End Set
    End Property
    Public ReadOnly Property Name As String Implements ITransform.Name
      Get
        Return "Translation"
      End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Example: a vector of (1,2,3) gives a matrix that carries the point (0,0,0) to (1,2,3).
    ''' </summary>
    Public Function ToMatrix() As Rhino.Geometry.Transform Implements ITransform.ToMatrix
      Return Rhino.Geometry.Transform.Translation(m_translation)
    End Function
    Public Overrides Function ToString() As String Implements ITransform.ToString
      ' An exactly zero Z is left out. Example: (1.234, 5, 0) gives "Move (1.23,5.0)".
      If m_translation.Z = 0.0 Then
        ' The "0.0#" format shows at least one and at most two decimals, so 5 prints as 5.0.
        Return String.Format("Move ({0:0.0#},{1:0.0#})", m_translation.X, m_translation.Y)
      Else
        Return String.Format("Move ({0:0.0#},{1:0.0#},{2:0.0#})", m_translation.X, m_translation.Y, m_translation.Z)
      End If
    End Function
#End Region

#Region "IO"
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements ITransform.Write
      ' Keys tx, ty and tz must match Read.
      writer.SetDouble("tx", m_translation.X)
      writer.SetDouble("ty", m_translation.Y)
      writer.SetDouble("tz", m_translation.Z)
      Return True
    End Function
    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements ITransform.Read
      ' Rebuilds the whole vector from the three doubles that Write stores, replacing any earlier
      ' value.
      m_translation = New Vector3d(reader.GetDouble("tx"), reader.GetDouble("ty"), reader.GetDouble("tz"))
      Return True
    End Function
#End Region

  End Class
End Namespace
