' Produces a list of Count text tags drawn from a pool of characters, each shaped by an optional
' format string. SolveInstance reads count, pool and format. It stops when the count is not
' positive or the pool is empty. Otherwise it asks a Grasshopper name constructor built from the
' pool for one tag per element. Init code entered on placement is assigned to the Count input.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports System.Collections.Generic

Namespace SetComponents.SequenceLists

  Public Class Component_CharSequence
    Inherits GH_Component
    Implements IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the CharSequence component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Sequence", "Seq", "Create a sequence of textual characters.", "Sets", "Sequence")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(0, code)
    End Sub

#End Region

#Region " Parameters "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_IntegerParam("Count", "C", "Number of elements in the sequence.", 10)
      pManager.Register_StringParam("Char Pool", "P", "Pool of characters available to the sequence.", "ABCDEFGHIJKLMNOPQRSTUVWXYZ")
      ' Marking this input optional lets the component solve without a format; SolveInstance then
      ' substitutes the default mask.
      pManager.Register_StringParam("Format", "F", "Optional formatting string", "{0}") : pManager.Param(2).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_StringParam("Sequence", "S", "Sequence of character tags")
    End Sub

#End Region

#Region " Main Method "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      'Declaration
      Dim count As Int32 = 0
      Dim pool As String = Nothing
      Dim style As String = Nothing

      'data collection
      If Not DA.GetData(0, count) Then Return 'No element count, abort
      If Not DA.GetData(1, pool) Then Return 'No char pool, abort
      ' The return value is ignored because the input is optional. style stays Nothing when no
      ' format arrives and is replaced two lines down.
      DA.GetData(2, style)            'No format, not an issue

      'Data conditioning
      If count <= 0 Then Return
      If String.IsNullOrEmpty(pool) Then Return
      ' An empty or missing format falls back to "{0}", the same value as the input's registered
      ' default.
      If String.IsNullOrEmpty(style) Then style = "{0}"

      'Computation
      Dim nc As New GH_CharPatternParamNameConstructor(pool, 100)
      nc.FormatMask = style
      ' Reset comes after FormatMask is assigned and before the first Next call, so keep this
      ' order when editing.
      nc.Reset()

      Dim list_out As New List(Of GH_String)
      For i = 1 To count
        ' Next is called exactly once per element, so the output always holds count tags.
        Dim name As New GH_String(nc.Next)
        list_out.Add(name)
      Next

      'Set Data
      DA.SetDataList(0, list_out)
    End Sub

#End Region

#Region " Component Variables "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Sequence
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{01640871-69EA-40ac-9380-4660D6D28BD2}")
      End Get
    End Property

#End Region

  End Class

End Namespace
