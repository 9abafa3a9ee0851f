' Wraps a Rhino hatch pattern as Grasshopper model content whose state lives in the nested
' Attributes object: a name, a fill type and an array of GH_ModelHatchLine. Instances come from
' the named presets, from a name string, or from an existing Rhino HatchPattern through the
' widening conversions, and each of these builds Attributes first and then wraps them.
' ToHatchPattern turns the attributes back into a Rhino HatchPattern, which baking adds to the
' document's hatch pattern table. Pushing goes through Attributes.PushReference and records the
' result as an id:name string. Attributes also define equality, hashing and chunked serialization
' of the lines.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
  ''' <summary>
  ''' Represents a Rhino hatch pattern model content.
  ''' </summary>
  <Kernel.Types.TypeName("Model Hatch Pattern")>
  <Kernel.Types.TypeDescription("Rhino model hatch pattern")>
  Public NotInheritable Class GH_ModelHatchPattern
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

#Region " Properties "
    ''' <summary>
    ''' Gets contextual information.
    ''' </summary>
    Public Overrides Function ToDetails() As String
      Return Nothing
    End Function

    Public Function ToAttributes() As Attributes
      Return Me.DuplicateAttributes
    End Function

    ''' <summary>
    ''' Retypes the base attribute storage as the hatch-specific Attributes so the getters below can
    ''' read Lines and FillType; the object it holds is the one from DefaultAttributes or the one
    ''' assigned by the Attributes conversion.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return MyBase.Attribs
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    ''' <summary>
    ''' Supplies an empty hatch Attributes as the default, so Lines starts as Nothing and
    ''' ToHatchPattern then writes an empty line list.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return New Attributes
      End Get
    End Property

    ''' <summary>
    ''' Exposes the attribute array read-only; it is Nothing for presets such as Solid that set no
    ''' lines.
    ''' </summary>
    Public ReadOnly Property Lines As IReadOnlyList(Of GH_ModelHatchLine)
      Get
        Return Attribs.Lines
      End Get
    End Property

    Public ReadOnly Property FillType As Rhino.DocObjects.HatchPatternFillType
      Get
        Return Attribs.FillType
      End Get
    End Property

    ''' <summary>
    ''' Each preset getter builds a fresh Attributes and widens it through the CType operator below,
    ''' so every access returns a new instance and editing one never alters later results. Solid
    ''' sets no Lines at all.
    ''' </summary>
    Public Shared ReadOnly Property Solid As GH_ModelHatchPattern
      Get
        Return New Attributes With {.Name = "Solid", .FillType = HatchPatternFillType.Solid}
      End Get
    End Property
    Public Shared ReadOnly Property Hatch1 As GH_ModelHatchPattern
      Get
        Return New Attributes With {.Name = "Hatch 1", .FillType = HatchPatternFillType.Lines, .Lines = {
          New GH_ModelHatchLine(0, 0, 2, 0, 0.0, 10.546875, 6.3281250000000009),
          New GH_ModelHatchLine(2, 0, 1, 2, -1.0, -4.3906249999999991, 8.4375)
        }
       }
      End Get
    End Property

    Public Shared ReadOnly Property Hatch2 As GH_ModelHatchPattern
      Get
        Return New Attributes With {.Name = "Hatch 2", .FillType = HatchPatternFillType.Lines, .Lines = {
          New GH_ModelHatchLine(0, 0, 2, 0, 0.0, -1.7929687499999999, 8.4375),
          New GH_ModelHatchLine(0, 0, 4, 0, 0.0, 0.0, 12.23046875),
          New GH_ModelHatchLine(0, 0, 2, 0, 0.0, 0.029296875000000001, 4.1484375)
        }
       }
      End Get
    End Property

    Public Shared ReadOnly Property Hatch3 As GH_ModelHatchPattern
      Get
        Return New Attributes With {.Name = "Hatch 3", .FillType = HatchPatternFillType.Lines, .Lines = {
          New GH_ModelHatchLine(0, 0, 2, 0, 0.0, -5.2734375, 8.4404296875001015),
          New GH_ModelHatchLine(0, 0, 8, 0, 0.0, -1.0986328125000426, 30.0)
        }
       }
      End Get
    End Property

    Public Shared ReadOnly Property Dash As GH_ModelHatchPattern
      Get
        Return New Attributes With {.Name = "Dash", .FillType = HatchPatternFillType.Lines, .Lines = {
          New GH_ModelHatchLine(0, 0, 10, 0, 0.0, 0.0, -4.0)
        }
       }
      End Get
    End Property

    Public Shared ReadOnly Property Grid As GH_ModelHatchPattern
      Get
        Return New Attributes With {.Name = "Grid", .FillType = HatchPatternFillType.Lines, .Lines = {
          New GH_ModelHatchLine(0, 2, 2, 0, 0.0, 0.0, 0.0),
          New GH_ModelHatchLine(2, 0, 1, 2, -1.0, 0.0, 0.0)
        }
       }
      End Get
    End Property

    Public Shared ReadOnly Property Grid60 As GH_ModelHatchPattern
      Get
        Return New Attributes With {.Name = "Grid 60", .FillType = HatchPatternFillType.Lines, .Lines = {
          New GH_ModelHatchLine(0, 0, 2, 0, 0.0, 10.546875, 4.2578125000000036),
          New GH_ModelHatchLine(2, 0, 2, 4, -1.0, 0.0, 0.0),
          New GH_ModelHatchLine(4, 0, 1, 2, -2.0, -5.2734375, 8.5000000000000036)
        }
       }
      End Get
    End Property

    Public Shared ReadOnly Property Plus As GH_ModelHatchPattern
      Get
        ' Plus Sign and Paving also turn off CanBeScaled and name an icon; the other presets keep
        ' the base defaults for those.
        Return New Attributes With {.Name = "Plus Sign", .CanBeScaled = False, .IconName = "Plus", .FillType = HatchPatternFillType.Lines, .Lines = {
          New GH_ModelHatchLine(0, 0, 4, 4, -0.75, 0.0, 5.65685424949238),
          New GH_ModelHatchLine(0, 0, 4, 4, -1.75, 0.0, 5.65685424949238),
          New GH_ModelHatchLine(4, 0, 4, -4, 0.75, 0.0, 5.65685424949238),
          New GH_ModelHatchLine(4, 0, 4, -4, 1.75, 0.0, 5.65685424949238)
        }
       }
      End Get
    End Property

    Public Shared ReadOnly Property Squares As GH_ModelHatchPattern
      Get
        ' The Name stored here is "Paving", not the property name, and baking looks up existing
        ' document patterns by that Name.
        Return New Attributes With {.Name = "Paving", .CanBeScaled = False, .IconName = "Square", .FillType = HatchPatternFillType.Lines, .Lines = {
          New GH_ModelHatchLine(-9.9999999999999999E+98, -9.9999999999999999E+98, 1E+99, 1E+99, 0.0, 0.0, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -9.9999999999999999E+98, 1E+99, 1E+99, 0.0, 5.0000000000000218, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -9.9999999999999999E+98, 1E+99, 1E+99, 0.0, 10.000000000000098, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -9.9999999999999999E+98, 1E+99, 1E+99, 0.0, -5.0000000000000062, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -9.9999999999999999E+98, 1E+99, 1E+99, 0.0, -10.000000000000016, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -5.0000000000000009, 1E+99, 1E+99, 0.0, 0.0, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -5.0000000000000009, 1E+99, 1E+99, 0.0, 5.0000000000000218, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -5.0000000000000009, 1E+99, 1E+99, 0.0, 10.000000000000057, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -5.0000000000000009, 1E+99, 1E+99, 0.0, -5.00000000000001, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -5.0000000000000009, 1E+99, 1E+99, 0.0, -10.000000000000043, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -10.000000000000002, 1E+99, 1E+99, 0.0, 0.0, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -10.000000000000002, 1E+99, 1E+99, 0.0, 5.0000000000000213, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -10.000000000000002, 1E+99, 1E+99, 0.0, 10.00000000000002, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -10.000000000000002, 1E+99, 1E+99, 0.0, -5.0000000000000036, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -10.000000000000002, 1E+99, 1E+99, 0.0, -10.000000000000002, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -15.000000000000002, 1E+99, 1E+99, 0.0, 0.0, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -15.000000000000002, 1E+99, 1E+99, 0.0, 5.0000000000000036, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -15.000000000000002, 1E+99, 1E+99, 0.0, 10.000000000000107, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -15.000000000000002, 1E+99, 1E+99, 0.0, -5.0000000000000036, 0.0),
          New GH_ModelHatchLine(-9.9999999999999999E+98, -15.000000000000002, 1E+99, 1E+99, 0.0, -10.000000000000002, 0.0)
        }
       }
      End Get
    End Property

#End Region

#Region " Casting "
    Public Shared Widening Operator CType(name As String) As GH_ModelHatchPattern
      ' Goes through Attributes.From(String), inherited from the base attributes type, and its
      ' result is widened by the next operator.
      Return Attributes.From(name)
    End Operator
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelHatchPattern
      ' Nothing maps to Nothing rather than to a wrapper with empty attributes; otherwise the
      ' wrapper holds the given object itself, not a copy.
      Return If(attributes Is Nothing, Nothing, New GH_ModelHatchPattern With {.Attribs = attributes})
    End Operator
    Public Shared Widening Operator CType(hatchPattern As Rhino.DocObjects.HatchPattern) As GH_ModelHatchPattern
      ' Throws ArgumentNullException for a Nothing pattern, raised inside Attributes.From.
      Return Attributes.From(hatchPattern)
    End Operator
#End Region

#Region " Functions "
    ''' <summary>
    ''' Fills target in place when one is given, else a new HatchPattern, and returns it; fill type,
    ''' lines and name always overwrite what the target had.
    ''' </summary>
    Friend Function ToHatchPattern(Optional target As HatchPattern = Nothing) As HatchPattern
      If target Is Nothing Then target = New HatchPattern

      With target
        .FillType = Attribs.FillType
        Dim list As New List(Of Rhino.DocObjects.HatchLine)
        ' With no lines an empty list is still passed, so any lines the target already had are
        ' replaced by none.
        If Lines IsNot Nothing Then
          For Each line In Lines
            list.Add(line.ToHatchLine())
          Next
        End If
        .SetHatchLines(list)
        .SetName(Attribs.Name, False)
      End With

      Return target
    End Function
#End Region

#Region " Baking "
    ''' <summary>
    ''' Reuses a same-named pattern only when att already targets the active layer and takes its
    ''' material from the layer; otherwise the old pattern is deleted and a new one added. Example:
    ''' a pattern named Grid already in the table, with att on another layer, leads to Delete, then
    ''' Add, then att moved to the active layer.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, <Out> ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Without an existing active layer nothing is looked up or added, and obj_guid is
      ' Guid.Empty.
      If Not doc.ActiveLayer.Exists Then
        obj_guid = Guid.Empty
        Return False
      End If

      Dim index = doc.HatchPatterns.Find(Attribs.Name)
      If index >= 0 Then
        Dim existing_pattern = doc.HatchPatterns(index)
        ' A deleted entry found by name is passed over, and a new pattern is added next to it.
        If Not existing_pattern.IsDeleted Then

          If att.LayerIndex = doc.ActiveLayer.Index AndAlso att.MaterialSource.Equals(ObjectMaterialSource.MaterialFromLayer) Then
            obj_guid = existing_pattern.Id
            Return True
          Else
            existing_pattern.Delete(False)
          End If

        End If

      End If

      index = doc.HatchPatterns.Add(ToHatchPattern())
      ' att is moved to the active layer before the result of Add is checked, so it is changed
      ' even when adding fails.
      att.LayerIndex = doc.ActiveLayer.Index

      ' A negative index means Add failed; obj_guid then becomes Guid.Empty and the material
      ' source is left as it was.
      If (index >= 0) Then
        att.MaterialSource = ObjectMaterialSource.MaterialFromLayer
        obj_guid = doc.HatchPatterns(index).Id

        Return True
      End If

      obj_guid = Guid.Empty

      Return False
    End Function

    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelHatchPattern) As HatchPattern
      ' Resolves the document-side pattern through the attributes' own PushReference.
      Return value.Attribs.PushReference(context)
    End Function
#End Region

#Region " ModelContentEnabler "
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        ' A new enabler is created on each access.
        Return New ModelContentEnabler
      End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelHatchPattern)
      Protected Overrides Function SubPushContent(modelContent As GH_ModelHatchPattern, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        Dim hp = PushReference(context, modelContent)
        ' The external id joins the pushed pattern's id and name with a colon; a pattern named
        ' Grid gives its id followed by ":Grid".
        externalId = hp.Id.ToString() & ":" & hp.Name

        Return True
      End Function
    End Class
#End Region

#Region " Nested types "
    ''' <summary>
    ''' Holds the pattern data that all wrappers read. Equality and hashing are defined on these
    ''' attributes, not on the wrapper.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Property Lines As GH_ModelHatchLine()

      ''' <summary>
      ''' Only Lines feed the hash, which stays consistent with Equals because equal attributes have
      ''' structurally equal lines. The product is taken in Long and folded back to 32 bits by
      ''' Long.GetHashCode, so neither the multiply nor CInt can overflow.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Const Seed As Integer = -1203192394
        Const M As Integer = -1521134295

        Dim hashCode As Long = Seed
        hashCode = (hashCode * M + (If(Me.Lines Is Nothing, 0, StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.Lines)))).GetHashCode()
        Return CInt(hashCode)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(TryCast(other, Attributes))
      End Function
      ''' <summary>
      ''' Two attribute sets are equal when their name, fill type and lines match.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(other, Nothing) Then Return False
        If ReferenceEquals(other, Me) Then Return True
        ' Lines are compared element by element. Nothing equals only Nothing, so a Solid preset,
        ' whose Lines is Nothing, differs from a copy read back through ReadData, whose Lines is
        ' an empty array.
        Return Me.Name = other.Name AndAlso Me.FillType = other.FillType AndAlso StructuralComparisons.StructuralEqualityComparer.Equals(Me.Lines, other.Lines)
      End Function
      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim target = New Attributes
        Me.CopyTo(target)
        Return target
      End Function
      Public Overrides Function ToGoo() As Kernel.Types.IGH_Goo
        ' Wraps this very object, so the goo and these attributes share state.
        Return New GH_ModelHatchPattern With {.Attribs = Me}
      End Function
      Public Shared Widening Operator CType(name As String) As Attributes
        Return GH_ModelHatchPattern.Attributes.From(name)
      End Operator
      Public Overloads Shared Function From(hatchPattern As Rhino.DocObjects.HatchPattern) As GH_ModelHatchPattern.Attributes
        ' Lines always ends up as an array. Zero line entries give ReDim Lines(-1), an empty
        ' array, and three give slots 0 to 2.
        If hatchPattern Is Nothing Then Throw New ArgumentNullException(NameOf(hatchPattern))

        Dim attributes As Attributes = New GH_ModelHatchPattern.Attributes
        With hatchPattern
          attributes.Name = .Name
          attributes.FillType = .FillType
          Dim LineCount = .LineData.Length
          ReDim attributes.Lines(LineCount - 1)
          For i = 0 To LineCount - 1
            attributes.Lines(i) = New GH_ModelHatchLine(.LineData(i))
          Next
        End With


        Return attributes
      End Function

      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' The count goes first so ReadData knows how many item chunks to look for; a Nothing array
        ' is written as count 0.
        If Not writer.TryWrite("HatchPattern.Attributes.11.1.Lines.Count", If(Lines Is Nothing, 0, Lines.Length)) Then Return False
        If Lines IsNot Nothing Then
          For i = 0 To Lines.Length - 1
            Dim line = Lines(i)
            ' Each line gets its own chunk keyed by its index, and the first failing write stops
            ' the loop with False.
            If Not line.Write(writer.CreateChunk("HatchPattern.Attributes.11.1.Lines.Item", i)) Then Return False
          Next
        End If
        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        Dim Lines_count As Integer = 0
        If Not reader.TryRead(Of Integer)("HatchPattern.Attributes.11.1.Lines.Count", Lines_count) Then Return False
        ' ReDim with Lines_count - 1 allocates exactly Lines_count slots; count 0 yields an empty
        ' array rather than Nothing.
        ReDim Lines(Lines_count - 1)
        For i = 0 To Lines_count - 1
          Lines(i) = New GH_ModelHatchLine()
          ' A failing chunk read returns False at once, and the remaining slots stay Nothing.
          If Not Lines(i).Read(reader.FindChunk("HatchPattern.Attributes.11.1.Lines.Item", i)) Then Return False
        Next

        Return True
      End Function
    End Class
#End Region
  End Class
End Namespace
