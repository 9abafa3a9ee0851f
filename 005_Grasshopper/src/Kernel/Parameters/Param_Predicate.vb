' Passes predicate values through the graph with an optional per-parameter Negate flag. After data
' is collected, a set flag replaces each non-null predicate with its Negate() result. The flag is
' shown as an invert state tag and toggled from the context menu on non-output parameters. It is
' cleared by RemoveEffects and written to the file only when it is True.
Imports System.Windows.Forms
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_Html = Grasshopper.GUI.HTML


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  '''   This class provides a basis for creating a Predicate parameter for the Grasshopper component library.
  ''' </summary>
  Public NotInheritable Class Param_Predicate
    Inherits GH_Param(Of GH_Predicate)

#Region "Constructors"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("fb3e1397-9f12-4f57-89bb-3c12a57b6d70")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Predicate_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Predicate", "Predicate", "A predicate defines the criteria and determines whether a specified object meets those criteria", "Params", "Primitive"))
    End Sub

#End Region

#Region "Casting methods"

    Protected Overrides Function PreferredCast(data As Object) As GH_Predicate
      ' Conversion of incoming data is delegated entirely to GH_Predicate.Cast.
      Return GH_Predicate.Cast(data)
    End Function

    Protected Overrides Function InstantiateT() As GH_Predicate
      ' New default values come from GH_Predicate.Empty rather than from a constructor call.
      Return GH_Predicate.Empty
    End Function

#End Region

#Region "Predicate Properties"

    ''' <summary>
    ''' When True, every predicate collected by this parameter is inverted before it leaves the
    ''' parameter.
    ''' </summary>
    Private _Negate As Boolean

    Public Property Negate() As Boolean
      Get
        Return Me._Negate
      End Get
      Set(value As Boolean)
        Me._Negate = value
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim l As GH_StateTagList = MyBase.StateTags
        ' The invert tag is added to the base tags only while negation is active.
        If Me.Negate Then l.Add(New GH_StateTag_Invert())
        Return l
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The Negate item is appended only for parameters whose kind is not output, and it is then
      ' repositioned among the Simplify, Graft, Flatten and Reverse items.
      If Not Me.Kind = GH_ParamKind.output Then
        Dim item As ToolStripItem = GH_DocumentObject.Menu_AppendItem(menu, "Negate", AddressOf Me.Menu_NegateClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Me.Negate)
        GH_DocumentObject.Menu_MoveItem(item, "Simplify", "Graft", "Flatten", "Reverse")
      End If
    End Sub

    Private Sub Menu_NegateClick(sender As Object, e As EventArgs)
      ' The undo event is recorded before the flag flips, so undoing it restores the previous
      ' Negate value.
      Me.RecordUndoEvent("Negate")
      Me.Negate = Not Me.Negate
      ' An output parameter also expires its owner so that the owner recomputes, and then a full
      ' solution is requested.
      If Me.Kind = GH_ParamKind.output Then Me.ExpireOwner()
      Me.ExpireSolution(True)
    End Sub

#End Region

#Region "Data processing"

    Protected Overrides Sub OnVolatileDataCollected()
      If Me.Negate Then
        ' Items are replaced in place in each branch of the collected tree. For example, the
        ' branch [p, Nothing, q] becomes [p.Negate(), Nothing, q.Negate()], and null slots stay
        ' null.
        For Each branch As List(Of GH_Predicate) In Me.m_data.Branches
          For i As Integer = 0 To branch.Count - 1
            If branch(i) Is Nothing Then Continue For
            branch(i) = branch(i)?.Negate()
          Next
        Next
      End If
    End Sub

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clearing the effects also turns negation off, along with whatever the base class resets.
      Me.Negate = False
    End Sub

#End Region

#Region "Documentation"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_Html.GH_HtmlFormatter(Me) With {
        .Title = "Predicate parameter",
        .Description = "Represents a collection of <a/ href=""https://en.wikipedia.org/wiki/Predicate_(mathematical_logic)"" target=""_blank"">logic predicates</a>. " &
                     "A predicate defines a criteria and determines whether an object meets this criteria",
        .ContactURI = "https://forum.example/"
      }
      html.AddRemark("Predicate data can only be inherited from other components inside the Grasshopper Network.", GH_Html.GH_HtmlFormatterPalette.Black, GH_Html.GH_HtmlFormatterPalette.White)
      html.AddRemark("Predicate values that pass through this parameter can be negated on the fly by checking the 'Negate' option in the parameter menu. ", GH_Html.GH_HtmlFormatterPalette.Black, GH_Html.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

#End Region

#Region "Persistence"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)
      ' The key is written only when True, so a file without it means "not negated".
      If Me.Negate Then writer.SetBoolean("Negate", Me.Negate)
      Return rc
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      ' The flag is reset first, so a file without the key leaves Negate False instead of keeping
      ' the value from before the read; the property is passed ByRef, so VB copies the read value
      ' back into it.
      Me.Negate = False
      reader.TryGetBoolean("Negate", Me.Negate)
      Return rc
    End Function

#End Region

  End Class
End Namespace
