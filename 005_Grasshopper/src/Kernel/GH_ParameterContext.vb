' Carries the settings a parameter needs while it runs: a context name, the Rhino document,
' whether the run mode is scripted, and a solve index that callers may change later. A separate
' attribute can be applied one or more times to a class, and each use records a parameter side and
' a component id.
Imports Grasshopper.Kernel
Namespace Grasshopper.Kernel

  Public Class GH_ParameterContext

#Region "Members"
    Private m_runmode As Rhino.Commands.RunMode
    Private _Name As String
    Private _IsScripted As Boolean
    Private _SolveIndex As Integer
    Private _RhinoDoc As Rhino.RhinoDoc

    ''' <summary>
    ''' Creates a new parameter context.
    ''' </summary>
    Public Sub New(ByVal contextName As String, ByVal rhDoc As Rhino.RhinoDoc, ByVal runmode As Rhino.Commands.RunMode)
      m_runmode = runmode
      _Name = contextName
      ' The scripted flag is worked out once here from the run mode and never changes afterwards.
      _IsScripted = (m_runmode = Rhino.Commands.RunMode.Scripted)
      _RhinoDoc = rhDoc
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property

    Public ReadOnly Property IsScripted As Boolean
      Get
        Return _IsScripted
      End Get
    End Property

    ''' <summary>
    ''' SolveIndex is the only setting that can change after construction, and it starts at zero.
    ''' </summary>
    Public Property SolveIndex As Integer
      Get
        Return _SolveIndex
      End Get

      Set
        _SolveIndex = Value
      End Set
    End Property

    Public ReadOnly Property RhinoDoc As Rhino.RhinoDoc
      Get
        Return _RhinoDoc
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Because AllowMultiple is set, a class can carry several of these, and subclasses inherit them.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True, Inherited:=True)>
  Friend Class ParameterAutocompleteAttribute
    Inherits Attribute
    Public Sub New(ByVal parameterSide As GH_ParameterSide, ByVal id As String)
      Me.Side = parameterSide
      ' TryParse does not throw, so an id string that doesn't parse leaves ComponentGuid without a
      ' usable value and raises no error.
      System.Guid.TryParse(id, ComponentGuid)
    End Sub

    Public ReadOnly Side As GH_ParameterSide
    Public ReadOnly ComponentGuid As Guid
  End Class
End Namespace
