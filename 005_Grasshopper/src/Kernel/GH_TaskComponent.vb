Imports System.Threading

Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports System.Windows.Forms

Imports My.Resources
Imports Grasshopper.Kernel.Undo
Imports System.Collections.Generic

Namespace Grasshopper.Kernel
  Friend Module IGH_DataAccessExtensions
    ''' <summary>
    ''' Provides a cancellation token for your multi-threaded solve method. If no token is available, CancellationToken.None is returned. This method only works in 'solve' mode.
    ''' </summary>
    ''' <param name="DA">Data access object.</param>
    ''' <returns>This method will return CancellationToken.None if your component isn't added to a document, when running on a background thread or even in Grasshopper 7.</returns>
    <Extension()>
    Function SolutionToken(DA As IGH_DataAccess) As CancellationToken
      ' TryCast yields Nothing for any other access object, so such callers get
      ' CancellationToken.None.
      Dim itr = TryCast(DA, GH_Component.GH_StructureIterator)
      Return If(itr?.Document?.AbortToken, CancellationToken.None)
    End Function
  End Module

  ''' <summary>
  ''' Facade component class that will allow for advanced multi-threading within components whilst also
  ''' making it possible to disable multithreading for specific components. In this fashion, no two threads 
  ''' will clash when accessing the deeper levels of Rhino and 3dm files (ie. as in per-object locking).
  ''' </summary>
  Public MustInherit Class GH_TaskCapableComponent(Of T)
    Inherits GH_Component
    Implements IGH_TaskCapableComponent

    Private _inPresolve As Boolean
    ReadOnly _tasks As New List(Of Task(Of T))

    Private _cancellationSource As CancellationTokenSource

    ''' <summary>
    ''' Initializes a new instance of the GH_TaskCapableComponent class.
    ''' </summary>
    Protected Friend Sub New()
      MyBase.New(String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
      UseTasks = True
      SerializeUseTasks = False
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_TaskCapableComponent class.
    ''' </summary>
    ''' <param name="name">Name of the component.</param>
    ''' <param name="nickname">Nickname of the component.</param>
    ''' <param name="description">Description of the component.</param>
    ''' <param name="category">Category to assign the component to.</param>
    ''' <param name="subCategory">Sub-category to assign this component to.</param>
    Protected Sub New(name As String, nickname As String, description As String, category As String, subCategory As String)
      MyBase.New(name, nickname, description, category, subCategory)
      UseTasks = True
      SerializeUseTasks = False
    End Sub

    ''' <summary>
    ''' Access the internal task list of the component.
    ''' </summary>
    Protected ReadOnly Property TaskList As List(Of Task(Of T))
      Get
        Return _tasks
      End Get
    End Property

    ''' <summary>
    ''' Get the current cancellation token for this document.
    ''' </summary>
    ''' <returns>A valid Cancellation token or CancellationToken.None;</returns>
    Protected ReadOnly Property CancelToken As CancellationToken
      Get
        ' Prefers this component's own source, which is linked to the document abort token.
        ' Outside a solution it falls back to the document token, and outside any document it
        ' returns None.
        Return If(_cancellationSource?.Token, If(OnPingDocument()?.AbortToken, CancellationToken.None))
      End Get
    End Property

    ''' <summary>
    ''' Obtain results from a currently running or completed task.
    ''' </summary>
    ''' <param name="access">The current data access object.</param>
    ''' <param name="data">An instance of T if one is returned by the Task object.</param>
    ''' <returns>True if the data was captured, false otherwise.</returns>
    Protected Function GetSolveResults(access As IGH_DataAccess, <Out()> ByRef data As T) As Boolean
      Dim result As Boolean = False
      data = Nothing

      ' An iteration index inside the list returns True even when its task is Nothing; data then
      ' stays Nothing.
      If access.Iteration < _tasks.Count Then
        result = True
        Dim tsk As Task(Of T) = _tasks(access.Iteration)

        If tsk IsNot Nothing Then
          ' Result blocks until the task finishes. A faulted or cancelled task throws here instead
          ' of returning.
          data = tsk.Result
        End If
      End If

      Return result
    End Function

    Protected Overrides Sub AfterSolveInstance()
      ' Clearing makes sure the next solution never reads results left over from this one.
      _tasks.Clear()
      ' Using captures the current source and disposes it on exit, even though the field is set to
      ' Nothing inside. A Nothing source is simply skipped.
      Using _cancellationSource
        _cancellationSource = Nothing
      End Using

      MyBase.AfterSolveInstance()
    End Sub


    ''' <summary>
    ''' Multi-threading can be enabled or disabled on a component per-component basis.
    ''' </summary>
    Public Property UseTasks As Boolean Implements IGH_TaskCapableComponent.UseTasks
    ''' <summary>
    ''' This stays False until a file supplied the flag or the user toggled it. Only then does Write
    ''' store UseTasks.
    ''' </summary>
    Private Property SerializeUseTasks As Boolean

    ''' <summary>
    ''' Gets or indeed sets a flag to indicate that the component is currently in PreSolve.
    ''' </summary>
    Public Property InPreSolve As Boolean
      Get
        Return _inPresolve
      End Get
      Set(Value As Boolean)
        ' Only a change of value has an effect. Setting True twice does not clear tasks or replace
        ' the source a second time.
        If _inPresolve = Value Then Return

        _inPresolve = Value

        If _inPresolve Then
          _tasks.Clear()

          ' Linking means a document abort cancels this source too. RequestTaskCancellation, by
          ' contrast, cancels only this component.
          _cancellationSource = CancellationTokenSource.CreateLinkedTokenSource(If(OnPingDocument()?.AbortToken, CancellationToken.None))
        End If
      End Set
    End Property

    ''' <summary>
    ''' Forces the existing cancellation token to expire.
    ''' </summary>
    Public Sub RequestTaskCancellation() Implements IGH_TaskCapableComponent.RequestTaskCancellation
      _cancellationSource?.Cancel()
    End Sub

    ''' <summary>
    ''' Update serialization so that we store the UseTasks flag only when it's false.
    ''' </summary>
    ''' <param name="writer">Chunk to write to.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If SerializeUseTasks Then
        writer.SetBoolean("UseTasks", UseTasks)
      End If

      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Update serialization so that we store the UseTasks flag only when it's false.
    ''' </summary>
    ''' <param name="reader">Chunk to read from.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Files without the key keep the constructor default of True and stay unserialized.
      SerializeUseTasks = reader.ItemExists("UseTasks")
      If SerializeUseTasks Then
        UseTasks = reader.GetBoolean("UseTasks")
      End If
      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Add additional information text to the instance description.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        Dim baseString As String = MyBase.InstanceDescription

        If UseTasks Then
          ' The text is appended with no separator, so the base description should end in a way
          ' that reads well before it.
          baseString &= "This component is using parallel computing."
        Else
          baseString &= "Parallel computing has been disabled."
        End If

        Return baseString
      End Get
    End Property

    ''' <summary>
    ''' Additional UI menu items for the UseTasks property.
    ''' </summary>
    ''' <param name="menu">The main UI dropdown menu.</param>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      Dim item As ToolStripMenuItem

      If UseTasks Then
        item = GH_DocumentObject.Menu_AppendItem(menu, "Parallel computing", AddressOf OnUseTasksClicked, Res_MainMenu.Object_UseTasks_On_20x20, True, True)
      Else
        item = GH_DocumentObject.Menu_AppendItem(menu, "Parallel computing", AddressOf OnUseTasksClicked, Res_MainMenu.Object_UseTasks_Off_20x20, True, False)
      End If

      item.ToolTipText = "Assign all available processors to this component."

      ' Places the toggle next to the "Enabled" and "Preview" entries rather than at the end of
      ' the menu.
      GH_DocumentObject.Menu_MoveItem(item, {"Enabled", "Preview"})

      MyBase.AppendAdditionalMenuItems(menu)
    End Sub
    Public Sub OnUseTasksClicked(sender As Object, e As EventArgs)
      If Me.UseTasks Then
        ' The record is made before UseTasks flips, so it holds the state that undo restores.
        Me.RecordUndoEvent("Disable Multithreading", New TaskUndoRecord(Me))
      Else
        Me.RecordUndoEvent("Enable Multithreading", New TaskUndoRecord(Me))
      End If
      ' Once toggled, the flag is written on every later save, whatever its value.
      SerializeUseTasks = True
      UseTasks = Not UseTasks
      Me.ExpireSolution(True)
    End Sub
  End Class

  ''' <summary>
  ''' One record serves both undo and redo by swapping the stored flag after each use.
  ''' </summary>
  Friend Class TaskUndoRecord
    Inherits GH_ObjectUndoAction
    Private _useTasks As Boolean

    Public Sub New(ByVal component As IGH_TaskCapableComponent)
      MyBase.New(component.InstanceGuid)
      _useTasks = component.UseTasks
    End Sub

    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Dim comp As IGH_TaskCapableComponent = TryCast(obj, IGH_TaskCapableComponent)

      If comp IsNot Nothing Then
        comp.UseTasks = _useTasks
        comp.ExpireSolution(False)

        ' After undo restores the old value, the record holds the newer value, so the next call
        ' (redo) reapplies it.
        _useTasks = Not _useTasks
      End If
    End Sub

    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Call Object_Undo(doc, obj)
    End Sub
  End Class
End Namespace
