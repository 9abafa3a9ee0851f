' Wraps a Rhino MeshingParameters value, or no value at all, as a Grasshopper model value that can
' be compared, cloned, serialized, offered as presets and moved between Rhino object attributes
' and Grasshopper data. A private Attributes structure holds an optional display name plus the
' parameters, and does the labelling, equality and key-by-key GH_IO serialization. The class
' forwards hashing, equality, display text and Read/Write to that structure. Conversions from
' MeshingParameters first look for an equal built-in preset and return that shared instance,
' otherwise they wrap the value. A missing value (Unset) becomes a document's current meshing
' style only when ToMeshingParameters is given a document.
Option Strict On

Imports System.Collections.Immutable
Imports System.ComponentModel
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros

  <Kernel.Types.TypeName("Model Mesher Settings")>
  <Kernel.Types.TypeDescription("Rhino mesher settings")>
  Public NotInheritable Class ModelMeshingParameters : Inherits ModelValue

    ''' <summary>
    ''' Value type pairing an optional label with optional parameters. Copying the structure copies
    ''' only the reference to Parameters, so Clone is what gives a duplicate its own
    ''' MeshingParameters.
    ''' </summary>
    Private Structure Attributes
      Implements GH_IO.GH_ISerializable
      Implements ICloneable

      ''' <summary>
      ''' A non-empty Name always wins. Otherwise the parameters are matched against the four
      ''' built-in Rhino settings with the MeshingParameters equality operator, and anything else
      ''' reads as "(Custom)"; for example FastRenderMesh with no name shows "(Speed)".
      ''' </summary>
      Public Overrides Function ToString() As String
        If Not String.IsNullOrEmpty(Name) Then
          Return Name
        End If
        If Parameters Is Nothing Then
          Return "(None)"
        End If
        If Parameters = MeshingParameters.Default Then
          Return "(Default)"
        End If
        If Parameters = MeshingParameters.FastRenderMesh Then
          Return "(Speed)"
        End If
        If Parameters = MeshingParameters.QualityRenderMesh Then
          Return "(Quality)"
        End If
        If Parameters = MeshingParameters.DefaultAnalysisMesh Then
          Return "(Default Analysis)"
        End If

        Return "(Custom)"
      End Function

      ''' <summary>
      ''' `a` starts as a member-wise copy of this structure, so Name is shared and only the
      ''' parameters are duplicated. A missing Parameters stays Nothing.
      ''' </summary>
      Private Function Clone() As Object Implements ICloneable.Clone
        Dim a As Attributes = Me
        If Parameters IsNot Nothing Then
          a.Parameters = New MeshingParameters(Parameters)
        End If
        Return a
      End Function
      Friend Property Name As String
      Friend Property Parameters As MeshingParameters
      ''' <summary>
      ''' Lets a bare MeshingParameters be passed where Attributes is expected, with no name; the
      ''' shared preset fields below rely on this when they call the private constructor.
      ''' </summary>
      Public Overloads Shared Widening Operator CType(source As MeshingParameters) As Attributes
        Return New Attributes With {.Parameters = source}
      End Operator

      ''' <summary>
      ''' Hashes only Parameters, matching Equals, which also ignores Name. Nothing hashes to zero.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return System.Collections.StructuralComparisons.StructuralEqualityComparer.GetHashCode(Parameters)
      End Function
      ''' <summary>
      ''' Any object that is not an Attributes is compared as an empty Attributes, so it equals this
      ''' value only when this value has no parameters.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(If(TypeOf other Is Attributes, DirectCast(other, Attributes), New Attributes()))
      End Function
      ''' <summary>
      ''' Name is not compared, so a labelled preset equals the unlabelled value with the same
      ''' parameters. Two missing Parameters are equal, and a missing one never equals a present
      ''' one.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        Return If(Parameters?.Equals(other.Parameters), other.Parameters Is Nothing)
      End Function
      ''' <summary>
      ''' Nothing at all is written for missing parameters, which Read treats as "leave unset".
      ''' RelativeTolerance is always written; every other setting is written only when it differs
      ''' from the default that Read falls back to, so omitted keys reproduce the same value.
      ''' </summary>
      Private Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        If Parameters Is Nothing Then
          Return True
        End If
        writer.SetDouble("RelativeTolerance", Parameters.RelativeTolerance)
        If Parameters.MinimumTolerance <> 0 Then
          writer.SetDouble("MinimumTolerance", Parameters.MinimumTolerance)
        End If
        If Parameters.MinimumEdgeLength <> 0 Then
          writer.SetDouble("MinimumEdgeLength", Parameters.MinimumEdgeLength)
        End If
        If Parameters.MaximumEdgeLength <> 0 Then
          writer.SetDouble("MaximumEdgeLength", Parameters.MaximumEdgeLength)
        End If
        If Parameters.GridMinCount <> 0 Then
          writer.SetInt32("GridMinCount", Parameters.GridMinCount)
        End If
        If Parameters.GridMaxCount <> 0 Then
          writer.SetInt32("GridMaxCount", Parameters.GridMaxCount)
        End If
        If Parameters.GridAspectRatio <> 0 Then
          writer.SetDouble("GridAspectRatio", Parameters.GridAspectRatio)
        End If
        If Parameters.GridAmplification <> 1.0 Then
          writer.SetDouble("GridAmplification", Parameters.GridAmplification)
        End If
        If Parameters.GridAngle <> 0 Then
          writer.SetDouble("GridAngle", Parameters.GridAngle)
        End If
        If Parameters.RefineGrid Then
          writer.SetBoolean("RefineGrid", Parameters.RefineGrid)
        End If
        If Parameters.RefineAngle <> 0 Then
          writer.SetDouble("RefineAngle", Parameters.RefineAngle)
        End If
        If Parameters.DoublePrecision Then
          writer.SetBoolean("DoublePrecision", Parameters.DoublePrecision)
        End If
        If Parameters.JaggedSeams Then
          writer.SetBoolean("JaggedSeams", Parameters.JaggedSeams)
        End If
        If Parameters.SimplePlanes Then
          writer.SetBoolean("SimplePlanes", Parameters.SimplePlanes)
        End If
        If Parameters.ComputeCurvature Then
          writer.SetBoolean("ComputeCurvature", Parameters.ComputeCurvature)
        End If
        If Parameters.TextureRange <> 0 Then
          writer.SetInt32("TextureRange", CInt(Parameters.TextureRange))
        End If
        Using display_parameters = Parameters.SubDDisplayParameters()
          If display_parameters.DisplayDensityIsAbsolute Then
            writer.SetBoolean("SubD_DisplayDensityIsAbsolute", True)
          End If
          ' The unsigned SubD display density is stored by reinterpreting its four bytes as a
          ' signed Int32, so values above Int32.MaxValue are written as negatives and Read
          ' reverses the same byte copy. An empty SubD is passed only to obtain the density value.
          writer.SetInt32("SubD_DisplayDensity", BitConverter.ToInt32(BitConverter.GetBytes(display_parameters.DisplayDensity(SubD.Empty)), startIndex:=0))
        End Using
        Return True
      End Function
      ''' <summary>
      ''' Without a RelativeTolerance key the parameters are left as they were and the read still
      ''' succeeds. Each TryGet passes a property ByRef, which Visual Basic copies in and back out;
      ''' on a failed read the explicit assignment resets that setting to the same default Write
      ''' uses for skipping it.
      ''' </summary>
      Private Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Dim relative_tolerance As Double = 0.0
        If reader.TryGetDouble("RelativeTolerance", relative_tolerance) Then
          ' The tolerance is given to the constructor and then assigned to RelativeTolerance, so
          ' the stored tolerance is kept exactly whatever the constructor derives from it.
          Parameters = New MeshingParameters(relative_tolerance) With {
            .RelativeTolerance = relative_tolerance
          }
          If Not reader.TryGetDouble("MinimumTolerance", Parameters.MinimumTolerance) Then
            Parameters.MinimumTolerance = 0.0
          End If
          If Not reader.TryGetDouble("MinimumEdgeLength", Parameters.MinimumEdgeLength) Then
            Parameters.MinimumEdgeLength = 0.0
          End If
          If Not reader.TryGetDouble("MaximumEdgeLength", Parameters.MaximumEdgeLength) Then
            Parameters.MaximumEdgeLength = 0.0
          End If
          If Not reader.TryGetInt32("GridMinCount", Parameters.GridMinCount) Then
            Parameters.GridMinCount = 0
          End If
          If Not reader.TryGetInt32("GridMaxCount", Parameters.GridMaxCount) Then
            Parameters.GridMaxCount = 0
          End If
          If Not reader.TryGetDouble("GridAspectRatio", Parameters.GridAspectRatio) Then
            Parameters.GridAspectRatio = 0.0
          End If
          If Not reader.TryGetDouble("GridAmplification", Parameters.GridAmplification) Then
            Parameters.GridAmplification = 1.0
          End If
          If Not reader.TryGetDouble("GridAngle", Parameters.GridAngle) Then
            Parameters.GridAngle = 0.0
          End If
          If Not reader.TryGetBoolean("RefineGrid", Parameters.RefineGrid) Then
            Parameters.RefineGrid = False
          End If
          If Not reader.TryGetDouble("RefineAngle", Parameters.RefineAngle) Then
            Parameters.RefineAngle = 0.0
          End If
          If Not reader.TryGetBoolean("DoublePrecision", Parameters.DoublePrecision) Then
            Parameters.DoublePrecision = False
          End If
          If Not reader.TryGetBoolean("JaggedSeams", Parameters.JaggedSeams) Then
            Parameters.JaggedSeams = False
          End If
          If Not reader.TryGetBoolean("SimplePlanes", Parameters.SimplePlanes) Then
            Parameters.SimplePlanes = False
          End If
          If Not reader.TryGetBoolean("ComputeCurvature", Parameters.ComputeCurvature) Then
            Parameters.ComputeCurvature = False
          End If
          Dim texture_range As Integer
          If Not reader.TryGetInt32("TextureRange", texture_range) Then
            texture_range = 0
          End If
          ' The stored integer is cast straight back to the enumeration, so a missing key gives
          ' value 0.
          Parameters.TextureRange = CType(texture_range, MeshingParameterTextureRange)

          Dim density_is_absolute As Boolean
          If Not reader.TryGetBoolean("SubD_DisplayDensityIsAbsolute", density_is_absolute) Then
            density_is_absolute = False
          End If
          Dim display_density As Integer
          ' SubD settings are applied only when a density was stored. The absolute flag chooses
          ' which factory interprets it, so the flag has to be read first.
          If reader.TryGetInt32("SubD_DisplayDensity", display_density) Then
            Dim dens As UInteger = BitConverter.ToUInt32(BitConverter.GetBytes(display_density), startIndex:=0)
            If density_is_absolute Then
              Parameters.SetSubDDisplayParameters(SubDDisplayParameters.CreateFromAbsoluteDisplayDensity(dens))
            Else
              Parameters.SetSubDDisplayParameters(SubDDisplayParameters.CreateFromDisplayDensity(dens))
            End If
          End If
        End If
        Return True
      End Function
    End Structure

    ''' <summary>
    ''' Name takes no part in hashing or equality; a named preset and the plain built-in with equal
    ''' parameters are equal.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return _Attributes.GetHashCode()
    End Function
    ''' <summary>
    ''' Only another ModelMeshingParameters can be equal; equality is then decided by the parameters
    ''' alone.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim meshing_parameters As ModelMeshingParameters = TryCast(other, ModelMeshingParameters)
      If TypeOf other IsNot ModelMeshingParameters Then
        Return False
      End If
      Return meshing_parameters._Attributes.Equals(_Attributes)
    End Function

    Public Sub New()
    End Sub
    Private Sub New(attributes As Attributes)
      _Attributes = attributes
    End Sub

    ''' <summary>
    ''' Scripts receive their own copy, so changing it cannot alter this value or a shared preset.
    ''' Unset gives Nothing.
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      Return If(_Attributes.Parameters Is Nothing, Nothing, New MeshingParameters(_Attributes.Parameters))
    End Function
    ''' <summary>
    ''' After the base copy, the structure is boxed as ICloneable because its Clone is private. The
    ''' result replaces the copied structure, so the duplicate does not share MeshingParameters with
    ''' the original.
    ''' </summary>
    Protected Overrides Function Clone() As Object
      Dim duplicate As ModelMeshingParameters = DirectCast(MyBase.Clone(), ModelMeshingParameters)
      duplicate._Attributes = DirectCast(DirectCast(duplicate._Attributes, ICloneable).Clone(), Attributes)
      Return duplicate
    End Function

    ''' <summary>
    ''' Default (empty) value means Unset: no name and no parameters.
    ''' </summary>
    Private _Attributes As Attributes

    ''' <summary>
    ''' Hidden from property grids; the text comes from the structure's labelling rules.
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return _Attributes.ToString()
      End Get
    End Property

    ''' <summary>
    ''' Shared instances: callers of these properties and of the conversions below all receive the
    ''' same object.
    ''' </summary>
    Public Shared ReadOnly Property DefaultRender As ModelMeshingParameters
      Get
        Return _DefaultRender
      End Get
    End Property
    Private Shared ReadOnly _DefaultRender As New ModelMeshingParameters(MeshingParameters.Default)

    Public Shared ReadOnly Property FastRender As ModelMeshingParameters
      Get
        Return _FastRender
      End Get
    End Property
    Private Shared ReadOnly _FastRender As New ModelMeshingParameters(MeshingParameters.FastRenderMesh)

    Public Shared ReadOnly Property QualityRender As ModelMeshingParameters
      Get
        Return _QualityRender
      End Get
    End Property
    Private Shared ReadOnly _QualityRender As New ModelMeshingParameters(MeshingParameters.QualityRenderMesh)

    Public Shared ReadOnly Property DefaultAnalysis As ModelMeshingParameters
      Get
        Return _DefaultAnalysis
      End Get
    End Property
    Private Shared ReadOnly _DefaultAnalysis As New ModelMeshingParameters(MeshingParameters.DefaultAnalysisMesh)

    Public Shared ReadOnly Property Unset As ModelMeshingParameters
      Get
        Return _Unset
      End Get
    End Property
    ''' <summary>
    ''' Has no parameters, so it displays "(None)" and resolves to the document style in
    ''' ToMeshingParameters.
    ''' </summary>
    Private Shared ReadOnly _Unset As New ModelMeshingParameters()

    ''' <summary>
    ''' Shared fields initialize in textual order, so this array must stay below the four preset
    ''' fields; placed above them, it would hold Nothing.
    ''' </summary>
    Private Shared ReadOnly BuiltInMeshingParameters As ModelMeshingParameters() = {DefaultRender, FastRender, QualityRender, DefaultAnalysis}

    ''' <summary>
    ''' Linear search using the MeshingParameters equality operator; the first equal preset is
    ''' returned, so DefaultRender wins over later presets with equal settings.
    ''' </summary>
    Private Shared Function TryGetBuiltInParameters(parameters As MeshingParameters, ByRef value As ModelMeshingParameters) As Boolean
      For i As Integer = 0 To BuiltInMeshingParameters.Length - 1
        If parameters = BuiltInMeshingParameters(i)._Attributes.Parameters Then
          value = BuiltInMeshingParameters(i)
          Return True
        End If
      Next
      value = Nothing
      Return False
    End Function

    ''' <summary>
    ''' Lazily yields Unset, two labelled built-ins, then one entry per meshing style stored under
    ''' the Rhino application settings at Options then MeshingParameterStyles. Settings are read on
    ''' each enumeration, not cached.
    ''' </summary>
    Friend Shared ReadOnly Iterator Property Presets As IEnumerable(Of ModelMeshingParameters)
      Get
        Yield ModelMeshingParameters.Unset
        Yield New ModelMeshingParameters(New Attributes With {
                                             .Name = "(Jagged and faster)",
                                             .Parameters = MeshingParameters.FastRenderMesh
                                           })
        Yield New ModelMeshingParameters(New Attributes With {
                                             .Name = "(Smooth and slower)",
                                             .Parameters = MeshingParameters.QualityRenderMesh
                                           })

        Dim root As PersistentSettings = Nothing
        If PersistentSettings.RhinoAppSettings.TryGetChild("Options", root) Then
          If root IsNot Nothing Then
            Dim root_settings As PersistentSettings = Nothing
            If root.TryGetChild("MeshingParameterStyles", root_settings) Then
              If root IsNot Nothing Then
                For Each child_key In root_settings.ChildKeys
                  ' Each stored style must have a GUID key and an encoded MeshParameters string
                  ' that decodes. Any failure or exception skips only that entry, so one bad style
                  ' does not stop the list.
                  Try
                    Dim child_key_as_guid As Guid
                    If Not Guid.TryParse(child_key, child_key_as_guid) Then
                      Continue For
                    End If

                    Dim child_settings As PersistentSettings = Nothing
                    If Not root_settings.TryGetChild(child_key, child_settings) OrElse child_settings Is Nothing Then
                      Continue For
                    End If

                    Dim encoding As String = Nothing
                    If Not child_settings.TryGetString("MeshParameters", encoding) OrElse encoding Is Nothing Then
                      Continue For
                    End If

                    Dim parameters As MeshingParameters = MeshingParameters.FromEncodedString(encoding)
                    If parameters Is Nothing Then
                      Continue For
                    End If

                    ' The name is optional; if none is stored it stays empty and the display text
                    ' falls back to the built-in or "(Custom)" label.
                    Dim name As String = String.Empty
                    child_settings.TryGetString("Name", name)

                    Yield New ModelMeshingParameters(New Attributes With {.Name = name, .Parameters = parameters})
                  Catch
                  End Try
                Next
              End If
            End If
          End If
        End If
      End Get
    End Property

    ''' <summary>
    ''' Nothing maps to Nothing, not Unset. A value equal to a built-in returns that shared
    ''' instance; any other value is copied, so later edits to the source do not reach the result.
    ''' </summary>
    Public Shared Widening Operator CType(parameters As MeshingParameters) As ModelMeshingParameters
      If parameters Is Nothing Then
        Return Nothing
      End If

      Dim value As ModelMeshingParameters = Nothing
      If Not TryGetBuiltInParameters(parameters, value) Then
        value = New ModelMeshingParameters(New MeshingParameters(parameters))
      End If
      Return value
    End Operator
    ''' <summary>
    ''' Missing custom parameters map to Unset rather than Nothing. Unlike the conversion operator,
    ''' a non-built-in value is wrapped without an explicit copy.
    ''' </summary>
    Friend Shared Function ExtractFrom(attributes As ObjectAttributes) As ModelMeshingParameters
      Dim parameters As MeshingParameters = attributes.CustomMeshingParameters
      If parameters Is Nothing Then
        Return Unset
      End If

      Dim value As ModelMeshingParameters = Nothing
      If Not TryGetBuiltInParameters(parameters, value) Then
        value = New ModelMeshingParameters(parameters)
      End If
      Return value
    End Function
    ''' <summary>
    ''' Assigns the stored parameters directly; for Unset this assigns Nothing.
    ''' </summary>
    Friend Sub ApplyTo(objectAttributes As ObjectAttributes)
      objectAttributes.CustomMeshingParameters = _Attributes.Parameters
    End Sub

    ''' <summary>
    ''' Accepts a boxed Attributes, a MeshingParameters, a GH_MeshingParameters wrapper, or a number
    ''' from 0 to 1. A number is passed to the MeshingParameters(Double) constructor, so 0.5 yields
    ''' parameters built from 0.5 and 1.5 yields Nothing. Any other input gives Nothing.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ModelMeshingParameters
      If TypeOf source Is Nullable(Of Attributes) Then
        Dim value As Nullable(Of Attributes) = DirectCast(source, Nullable(Of Attributes))
        Return If(value.HasValue, New ModelMeshingParameters(value.Value), Nothing)
      Else
        Dim parameters As MeshingParameters = TryCast(source, MeshingParameters)
        If parameters IsNot Nothing Then
          Return CType(parameters, ModelMeshingParameters)
        End If
      End If
      Dim goo_parameters As Kernel.Types.GH_MeshingParameters = TryCast(source, Kernel.Types.GH_MeshingParameters)
      If goo_parameters IsNot Nothing Then
        ' The wrapped value goes through the same conversion, so a preset match returns the shared
        ' instance and an empty wrapper gives Nothing.
        Return CType(goo_parameters.Value, ModelMeshingParameters)
      End If
      Dim goo_number As Kernel.Types.GH_Number = TryCast(source, Kernel.Types.GH_Number)
      If goo_number IsNot Nothing Then
        Dim value As Double = goo_number.Value
        If 0.0 <= value AndAlso value <= 1.0 Then
          Return CType(New MeshingParameters(value), ModelMeshingParameters)
        End If
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Always returns a copy of stored parameters. For Unset, the result is the document's
    ''' parameters for its current meshing style, or Nothing when no document is given.
    ''' </summary>
    Public Overloads Function ToMeshingParameters(Optional document As RhinoDoc = Nothing) As MeshingParameters
      If _Attributes.Parameters Is Nothing Then
        If document Is Nothing Then
          Return Nothing
        Else
          Return document.GetMeshingParameters(document.MeshingParameterStyle)
        End If
      End If
      Return New MeshingParameters(_Attributes.Parameters)
    End Function
    ''' <summary>
    ''' Uses the active Rhino document, so casting Unset fails when there is no document to resolve
    ''' it. Because IsAssignableFrom accepts base types, asking for Object matches the first test
    ''' and yields a GH_MeshingParameters wrapper rather than a bare MeshingParameters.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_MeshingParameters)) Then
        Dim value = ToMeshingParameters(Instances.ActiveRhinoDoc)
        If value Is Nothing Then
          Return False
        Else
          target = DirectCast(DirectCast(New Kernel.Types.GH_MeshingParameters(value), Object), T)
          Return True
        End If
      End If
      If GetType(T).IsAssignableFrom(GetType(MeshingParameters)) Then
        Dim value = ToMeshingParameters(Instances.ActiveRhinoDoc)
        If value Is Nothing Then
          Return False
        Else
          target = DirectCast(DirectCast(value, Object), T)
          Return True
        End If
      End If
      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Serialization is delegated to the base helpers with the Attributes structure, whose own
    ''' Write and Read decide the stored keys.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return WriteValue(writer, _Attributes)
    End Function
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ReadValue(reader, _Attributes)
    End Function

  End Class

End Namespace
