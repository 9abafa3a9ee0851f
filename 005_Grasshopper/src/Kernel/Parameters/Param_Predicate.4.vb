' Defines a hidden Grasshopper parameter that carries GH_Predicate values and can invert them as
' they pass through. The Negate flag drives the extra behaviour. OnVolatileDataCollected replaces
' each non-null predicate with its negation, and StateTags shows an invert tag. The context menu
' toggles the flag on input parameters, RemoveEffects clears it, and Write and Read persist it.
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types
Imports System

Namespace Grasshopper.Kernel.Parameters
  Public NotInheritable Class Param_Predicate
    Inherits GH_Param(Of GH_Predicate)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{fb3e1397-9f12-4f57-89bb-3c12a57b6d70}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Predicate_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription(
                     "Predicate", "Predicate",
                     "A predicate defines the criteria and determines whether a specified " &
                     "object meets those criteria", "Params", "Primitive"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As GH_Predicate
      ' Conversion of any incoming object is left entirely to GH_Predicate.Cast.
      Return GH_Predicate.Cast(data)
    End Function

    Protected Overrides Function InstantiateT() As GH_Predicate
      ' The blank instance comes from GH_Predicate.Empty rather than from a constructor call.
      Return GH_Predicate.Empty
    End Function

    ''' <summary>
    ''' False by default. While True, collected predicates are replaced by their negations.
    ''' </summary>
    Public Property Negate As Boolean

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' The base tag list gets an invert tag appended only while Negate is on.
        Dim tags = MyBase.StateTags
        If Negate Then tags.Add(New GH_StateTag_Invert)
        Return tags
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
      ' Base menu items are added first. Output parameters get no Negate entry; for inputs, the
      ' entry is checked to match Negate and repositioned relative to the Simplify, Graft, Flatten
      ' and Reverse items.
      MyBase.AppendAdditionalMenuItems(menu)
      If Kind = GH_ParamKind.output Then Return
      GH_DocumentObject.Menu_MoveItem(GH_DocumentObject.Menu_AppendItem(
                                        menu, "Negate", AddressOf Menu_NegateClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16,
                                        True, Me.Negate), "Simplify", "Graft", "Flatten", "Reverse")
    End Sub
    Private Sub Menu_NegateClick(sender As Object, e As EventArgs)
      ' The undo event is recorded before the flag flips, so the recorded state is the previous
      ' Negate value. The solution is then expired so the change takes effect.
      Me.RecordUndoEvent("Negate")
      Negate = Not Negate
      If Kind = GH_ParamKind.output Then
        ExpireOwner()
      End If
      Me.ExpireSolution(True)
    End Sub

    Protected Overrides Sub OnVolatileDataCollected()
      ' Does nothing unless Negate is set. Otherwise it walks every branch of m_data and
      ' overwrites each non-null item in place with its Negate() result, leaving null slots as
      ' they are.
      If Not Negate Then Return
      For Each branch In m_data.Branches
        For i = 0 To branch.Count - 1
          If (branch(i) IsNot Nothing) Then
            branch(i) = branch(i)?.Negate()
          End If
        Next
      Next
    End Sub

    Public Overrides Sub RemoveEffects()
      ' Removing effects also drops negation, after the base implementation has run.
      MyBase.RemoveEffects()
      Negate = False
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim _doc As New GH_HtmlFormatter(Me) With {
        .Title = "Predicate parameter",
        .Description = "Represents a collection of <a/ href=""https://en.wikipedia.org/wiki/Predicate_(mathematical_logic)"" target=""_blank"">logic predicates</a>. " &
                       "A predicate defines a criteria and determines whether an object meets this criteria",
        .ContactURI = "https://discourse.teltera.com/"
      }
      _doc.AddRemark("Predicate data can only be inherited from other components inside the Grasshopper Network.",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      _doc.AddRemark("Predicate values that pass through this parameter can be negated on the fly by checking the 'Negate' option in the parameter menu. ",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return _doc.HtmlFormat()
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim flag = MyBase.Write(writer)
      ' The key is written only when Negate is True, so a file without it stands for not negated.
      If Negate Then
        writer.SetBoolean("Negate", Negate)
      End If
      Return flag
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim flag As Boolean = MyBase.Read(reader)
      ' Negate is reset to False first, so a file lacking the key ends up not negated. The result
      ' of the base Read is what gets returned.
      Negate = False
      reader.TryGetBoolean("Negate", Negate)
      Return flag
    End Function
  End Class
End Namespace
