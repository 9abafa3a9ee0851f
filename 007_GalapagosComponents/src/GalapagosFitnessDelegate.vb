' Holds an ordered genotype of number sliders and gene-list objects plus a phenotype parameter,
' turns them into a Galapagos genome, and scores genomes. CreateGenome emits one gene per slider
' and one per gene-list entry, in genotype order. ComputeFitness walks that same order to write
' gene values back, re-solves the document once and reads numbers from the phenotype. A genome is
' only meaningful against the genotype it was built from, and PhenoType must be set before
' scoring.
Imports System
Imports System.Linq
Imports GH = Grasshopper
Imports GHK = Grasshopper.Kernel
Imports GHKS = Grasshopper.Kernel.Special
Imports GHKT = Grasshopper.Kernel.Types
Imports GP = Galapagos
Imports GPS = Galapagos.Solvers

Public Class GalapagosFitnessDelegate

#Region "Genotype"

  ''' <summary>
  ''' List order fixes the gene order shared by CreateGenome and ComputeFitness; AddGene refuses
  ''' duplicates.
  ''' </summary>
  Private m_genotype As New List(Of GHK.IGH_DocumentObject)

  Public Sub ClearGenome()
    m_genotype.Clear()
  End Sub
  Public Sub AddGene(ByVal slider As GHKS.GH_NumberSlider)
    If m_genotype.Contains(slider) Then
      Throw New InvalidOperationException("Slider is already part of this genome")
    End If
    m_genotype.Add(slider)
  End Sub
  Public Sub AddGene(ByVal genelist As GalapagosGeneListObject)
    If m_genotype.Contains(genelist) Then
      Throw New InvalidOperationException("GeneList is already part of this genome")
    End If
    m_genotype.Add(genelist)
  End Sub

  ''' <summary>
  ''' Builds a new list of instance ids each call, so editing it does not change the genotype.
  ''' </summary>
  Public ReadOnly Property GenoType() As List(Of Guid)
    Get
      Dim l_ids As New List(Of Guid)(m_genotype.Count)
      For Each go As GHK.IGH_DocumentObject In m_genotype
        l_ids.Add(go.InstanceGuid)
      Next
      Return l_ids
    End Get
  End Property

#End Region

#Region "Phenotype"

  Private m_phenotype As GHK.IGH_Param

  Public Property PhenoType() As GHK.IGH_Param
    Get
      Return m_phenotype
    End Get
    Set(ByVal value As GHK.IGH_Param)
      m_phenotype = value
    End Set
  End Property

#End Region

  Public Function CreateGenome() As GPS.GP_Genome
    Dim l_genome As New GPS.GP_Genome
    For i As Integer = 0 To m_genotype.Count - 1
      If TypeOf m_genotype(i) Is GHKS.GH_NumberSlider Then
        Dim slider As GHKS.GH_NumberSlider = CType(m_genotype(i), GHKS.GH_NumberSlider)
        ' The gene is built from the slider's current tick, zero and its tick count.
        l_genome.Add(New GPS.GP_Gene(slider.TickValue, 0, slider.TickCount))
      ElseIf TypeOf m_genotype(i) Is GalapagosGeneListObject Then
        Dim genelist As GalapagosGeneListObject = _
        CType(m_genotype(i), GalapagosGeneListObject)
        ' A list with three entries adds three genes, all built with the list's single TickCount.
        For j As Integer = 0 To genelist.Count - 1
          l_genome.Add(New GPS.GP_Gene(genelist.TickValue(j), 0, genelist.TickCount))
        Next
      End If
    Next
    Return l_genome
  End Function

  Public Sub ComputeFitness(ByVal genome As GPS.GP_Genome)
    If genome Is Nothing Then Throw New ArgumentNullException("genome")
    'Initially set the fitness to NaN.
    genome.Fitness = 0.0 / 0.0

    'Locate the phenotype.
    Dim l_document As GHK.GH_Document = m_phenotype.OnPingDocument
    ' Without the owning document nothing can be solved, so fitness stays NaN.
    If l_document Is Nothing Then
      Dim id As Guid = New Guid("{163D9456-CC08-4282-AB99-47A5D67D653B}")
      GH.Tracing.Assert(id, "Phenotype document could not be found")
      Return
    End If

    'Inject genes into the genotype.
    Dim i As Integer = 0
    Dim j As Integer = 0
    ' i walks genes and j walks genotype objects. For a slider followed by a three-entry list and
    ' four genes, the slider takes gene 0, the list takes genes 1 to 3, and the loop ends with i=4
    ' and j=2.
    While (i < genome.Count AndAlso j < m_genotype.Count)
      Dim g As GPS.GP_Gene = genome.Item(i)
      Dim go As GHK.IGH_DocumentObject = m_genotype(j)

      If TypeOf go Is GHKS.GH_NumberSlider Then
        Dim slider As GHKS.GH_NumberSlider = CType(go, GHKS.GH_NumberSlider)
        ' With events off, setting TickValue only expires the slider, so the single NewSolution
        ' below solves everything once.
        slider.Slider.RaiseEvents = False
        slider.TickValue = genome(i).Value
        slider.ExpireSolution(False)
        slider.Slider.RaiseEvents = True

        i += 1 : j += 1 'A single gene value advances i, and j.
      ElseIf TypeOf go Is GalapagosGeneListObject Then

        Dim gl As GalapagosGeneListObject = _
        CType(go, GalapagosGeneListObject)

        For l As Integer = 0 To gl.Count - 1
          gl.TickValue(l) = genome.Item(i).Value
          i += 1
          ' If genes run out partway through a list, the remaining entries keep their old values.
          If i >= genome.Count Then Exit For
        Next
        gl.ExpireSolution(False)

        j += 1 'Value list advances j by only one.
      Else
        'Encountered some other kind of object, ignore it
      End If
    End While

    'Run the solver.
    l_document.NewSolution(False)
    ' Empty phenotype data leaves fitness NaN with no history note.
    If Me.m_phenotype.VolatileData.IsEmpty Then
      Return
    End If

    'read fitness data from the system.
    Dim l_sum As Double = 0.0
    Dim l_cnt As Integer = 0
    For Each l_item As GHKT.IGH_Goo In Me.m_phenotype.VolatileData.AllData(True)
      Dim l_temp As Double = Double.NaN
      ' Items that fail to convert or convert to NaN are skipped.
      If GHK.GH_Convert.ToDouble(l_item, l_temp, GHK.GH_Conversion.Both) Then
        If Not Double.IsNaN(l_temp) Then
          l_sum += l_temp
          l_cnt += 1
        End If
      End If
    Next

    ' For values 2, NaN and 4, l_cnt is 2 and fitness is 3, with a history note.
    If l_cnt = 0 Then
      genome.AddHistoryRecord("No fitness value was supplied")
    ElseIf l_cnt = 1 Then
      genome.Fitness = l_sum
    ElseIf l_cnt > 1 Then
      genome.AddHistoryRecord("Multiple fitness values were supplied, fitness is defined as the average.")
      genome.Fitness = l_sum / l_cnt
    End If

  End Sub

End Class
