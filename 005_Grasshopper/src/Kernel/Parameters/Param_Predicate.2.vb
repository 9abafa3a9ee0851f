Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Undo.Actions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a special "predicate" parameter that holds true-false information.
  ''' </summary>
  Public NotInheritable Class Param_Predicate
    Inherits GH_Param(Of GH_Predicate)

    ''' <summary>
    ''' Access the element negation.
    ''' </summary>
    Public Property Negate As Boolean

    ''' <summary>
    ''' Represents this Parameter's Unique ID
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("DF114C66-EB98-46f2-A751-87EF3C8A0F25")
      End Get
    End Property

    ''' <summary>
    ''' Represents this parameters exposure level.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.IconPanel_Predicate
      End Get
    End Property

    ''' <summary>
    ''' Accepts anything GH_Convert.ToBoolean can turn into a Boolean under both conversion levels.
    ''' Nothing means the conversion failed.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Predicate
      Dim buf As Object = Nothing
      If GH_Convert.ToBoolean(data, buf, GH_Conversion.Both) Then
        Return New GH_Predicate(CType(buf, Boolean))
      End If
      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_Predicate
      Return New GH_Predicate()
    End Function

    ''' <summary>
    ''' Adds additional menu items before the ShowPreview section.
    ''' </summary>
    ''' <param name="menu"></param>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      ' Only the reverse toggle is appended. The base class's additional items are not added.
      Menu_AppendReverseParameter(menu)
    End Sub

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        If Negate Then
          ' Soft constraint adds a "(soft)" line. Whether the label carries "!" depends on Negate.
          If TypeConstraint = GH_Conversion.Soft Then
            Return GH_Attributes.CombineTags(MyBase.StateTags, New GH_StateTagList(GH_StateTag.Msg("Bool" & Environment.NewLine &
                        "(soft)"), "Boolean parameters accept a wide range of data types."))
          End If
          Return GH_Attributes.CombineTags(MyBase.StateTags, New GH_StateTagList(GH_StateTag.Msg("Bool"), "Boolean parameters accept only boolean true/false values."))
        Else
          If TypeConstraint = GH_Conversion.Soft Then
            Return GH_Attributes.CombineTags(MyBase.StateTags, New GH_StateTagList(GH_StateTag.Msg("Bool!" & Environment.NewLine &
                     "(soft)"), "Boolean parameters accept a wide range of data types."))
          End If
          Return GH_Attributes.CombineTags(MyBase.StateTags, New GH_StateTagList(GH_StateTag.Msg("Bool!"), "Boolean parameters accept only boolean true/false values."))
        End If
      End Get
    End Property

    Protected Overrides Sub OnVolatileDataCollected()
      ' Negation flips the collected items in place, before the base hook runs. Anything in the
      ' base call therefore already sees negated values. Null entries are skipped.
      If Negate Then
        For p As Integer = 0 To Paths.Count - 1
          Dim branch As List(Of GH_Predicate) = VolatileData.Branch(p)
          For i As Integer = 0 To branch.Count - 1
            If branch(i) IsNot Nothing Then
              branch(i).Value = Not branch(i).Value
            End If

          Next
        Next
      End If

      MyBase.OnVolatileDataCollected()
    End Sub

    ''' <summary>
    ''' Converts internal state.
    ''' </summary>
    Public Overrides Sub RemoveEffects()
      ' Returns early when not negated, so the values are never flipped twice.
      If Not Negate Then Return
      Negate = False

      ' Flips the current volatile values back, so the data matches the cleared flag without
      ' collecting again.
      For p As Integer = 0 To Paths.Count - 1
        Dim branch As List(Of GH_Predicate) = VolatileData.Branch(p)
        For i As Integer = 0 To branch.Count - 1
          If branch(i) IsNot Nothing Then
            branch(i).Value = Not branch(i).Value
          End If
        Next
      Next

      ExpirePreview(True)
      Params.OnParametersChanged()
      Instances.RedrawAll()

    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' Without a help server, or with another help browser configured, the fixed address is
      ' returned instead of the page.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_predicate
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

#Region "DefaultValueScripting"

    ''' <summary>
    ''' Through this method, derived classes may add data to the write archive.
    ''' </summary>
    ''' <param name="writer">Write archive to append to.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' A failed base write stops here, so Negate is not written after a partial archive.
      If MyBase.Write(writer) = False Then Return False
      writer.SetBoolean("Negate", Negate)
      Return True
    End Function

    ''' <summary>
    ''' Through this method derived classes can append data from the archive.
    ''' </summary>
    ''' <param name="reader">Archive to read from.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      If MyBase.Read(reader) = False Then Return False
      ' Unlike the other readers here, Negate is read without an ItemExists check.
      Negate = reader.GetBoolean("Negate")
      Return True
    End Function

#End Region


  End Class
End Namespace
