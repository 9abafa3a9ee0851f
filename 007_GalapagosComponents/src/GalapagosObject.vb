' Records how a Galapagos run is wired into the document: the GUID of the fitness object (Output),
' the GUIDs of the gene objects (Inputs) and the solver settings. The constructor starts from
' default settings, and DisplayEditor opens an editor bound to this object. Write and Read carry
' all three through the document file in one chunk.
Imports Grasshopper
Imports Grasshopper.Kernel

Public Class GalapagosObject
  Inherits Grasshopper.Kernel.GH_DocumentObject

  Public Sub New()
    MyBase.New("Galapagos", "Galapagos", "Interface with Galapagos evolutionary solver", "Params", "Util")
    Galapagos.GUI.GP_GUI.UseBogusDataInGUI = False
    m_settings = Galapagos.Solvers.GP_SolverSettings.Default
  End Sub

  Public Overrides Sub CreateAttributes()
    m_attributes = New GalapagosObjectAttributes(Me)
  End Sub

  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return Grasshopper.Kernel.GH_Exposure.hidden
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{E6DD2904-14BC-455b-8376-948BF2E3A7BC}")
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Galapagos_24x24
    End Get
  End Property

  Private m_settings As Galapagos.Solvers.GP_SolverSettings
  Public Property Settings() As Galapagos.Solvers.GP_SolverSettings
    Get
      Return m_settings
    End Get
    Set(ByVal value As Galapagos.Solvers.GP_SolverSettings)
      m_settings = value
    End Set
  End Property

  Private m_out As Guid
  Public Property Output() As Guid
    Get
      Return m_out
    End Get
    Set(ByVal value As Guid)
      m_out = value
    End Set
  End Property

  Public Function IsInput(ByVal id As Guid) As Boolean
    Return Me.Inputs.Contains(id)
  End Function

  Private m_in As New List(Of Guid)
  ''' <summary>
  ''' Returns the live list, so callers add or remove gene GUIDs on it directly; IsInput is a linear
  ''' search over the same list.
  ''' </summary>
  Public ReadOnly Property Inputs() As List(Of Guid)
    Get
      Return m_in
    End Get
  End Property

  Public Sub DisplayEditor()
    Dim editor = New GalapagosEditor()
    editor.SetOwner(Me)
    Grasshopper.GUI.GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
    ' Show rather than ShowDialog keeps the editor open while work in the document continues.
    editor.Show(Instances.DocumentEditor)
  End Sub

#Region "Serialisation"
  ''' <summary>
  ''' Genes are written as a count followed by an indexed "gene" list, and Read loops over that
  ''' count. The settings are written as the UTF-8 bytes of their XML text and are left out when
  ''' there are none or the text is empty.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

    Dim chunk = writer.CreateChunk("GalapagosData")
    chunk.SetGuid("fitness", m_out)
    chunk.SetInt32("gene_count", m_in.Count)
    For i As Integer = 0 To m_in.Count - 1
      chunk.SetGuid("gene", i, m_in(i))
    Next

    If (Not Me.Settings Is Nothing) Then
      Dim xml As String = Me.Settings.Serialize()
      If (Not String.IsNullOrEmpty(xml)) Then
        Dim enc As New System.Text.UTF8Encoding()
        Dim raw As Byte() = enc.GetBytes(xml)
        chunk.SetByteArray("solver_settings", raw)
      End If
    End If

    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' Links are cleared first, so a file without the chunk leaves no output and no genes. Settings
    ' are reset to the defaults only when the chunk exists.
    m_out = Guid.Empty
    m_in.Clear()
    Dim chunk = reader.FindChunk("GalapagosData")
    If (chunk IsNot Nothing) Then
      m_out = chunk.GetGuid("fitness")
      Dim cnt As Integer = chunk.GetInt32("gene_count")
      For i As Integer = 0 To cnt - 1
        m_in.Add(chunk.GetGuid("gene", i))
      Next

      m_settings = Galapagos.Solvers.GP_SolverSettings.Default
      If (chunk.ItemExists("solver_settings")) Then
        Dim raw As Byte() = chunk.GetByteArray("solver_settings")
        Dim enc As New System.Text.UTF8Encoding()
        Dim xml As String = enc.GetString(raw)
        If (Not String.IsNullOrEmpty(xml)) Then
          m_settings.Deserialize(xml)
        End If
        ' When stored settings yield no coupling entries, the default coupling entries are added
        ' so the list is never left empty.
        If (m_settings.GA_Coupling.Count = 0) Then
          m_settings.GA_Coupling.AddRange(Galapagos.Solvers.GP_SolverSettings.Default.GA_Coupling)
        End If
      End If
    End If

    Return MyBase.Read(reader)
  End Function
#End Region

End Class
