' Models a force field as a list of field elements (point and line charges) whose forces are
' summed at any location, and traces paths through that field by integrating step by step.
' GH_Field owns the element list. TensorAt adds up each element's Force, skipping limited elements
' outside their box. SolveStep picks an Euler or Runge-Kutta rule built on TensorAt, and
' SolveSteps repeats SolveStep with an adaptive step factor to build a polyline of points. Saving
' stores each element's ElementGuid next to its own data chunk, and reading maps those Guids back
' to classes found by reflection, while preview drawing and clipping boxes are delegated to the
' elements.
Imports System.Drawing

Imports Rhino.Geometry
Imports Rhino.Collections
Imports Rhino.Display

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a List of scalar IGH_FieldElement objects.
  ''' </summary>
  Public Class GH_Field
    Implements IGH_Goo, IGH_PreviewData

#Region "members"
    ''' <summary>
    ''' The field's only state; every evaluation, solve, save and preview walks this list in order.
    ''' It is never replaced, only cleared and refilled by Read.
    ''' </summary>
    Private m_elements As New List(Of IGH_FieldElement)()
#End Region

#Region "constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Field" /> instance.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Deep copy: each element is cloned through its own Duplicate, so changing the copy's elements
    ''' leaves the source field untouched. A null argument throws instead of yielding an empty
    ''' field.
    ''' </summary>
    Public Sub New(other As GH_Field)
      If other Is Nothing Then
        Throw New ArgumentNullException("other")
      End If
      For Each ele As IGH_FieldElement In other.m_elements
        m_elements.Add(ele.Duplicate())
      Next
    End Sub

    ''' <summary>
    ''' Goes through the copy constructor, so the duplicate owns cloned elements rather than sharing
    ''' them with this field.
    ''' </summary>
    Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return New GH_Field(Me)
    End Function

#End Region

#Region "properties"

    Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      ' Don't give anybody a proxy to this class.
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns the live list rather than a copy, so callers that add or remove elements change this
    ''' field directly.
    ''' </summary>
    Public ReadOnly Property Elements() As List(Of IGH_FieldElement)
      Get
        Return m_elements
      End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean Implements IGH_Goo.IsValid
      Get
        ' At the moment, a null field is a valid field.
        Return True
      End Get
    End Property
    Public ReadOnly Property IsValidWhyNot() As String Implements IGH_Goo.IsValidWhyNot
      Get
        ' At the moment, a null field is a valid field.
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Attempt to cast an object to a GH_Field type.
    ''' </summary>
    ''' <param name="[source]">Input object.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Function CastFrom([source] As Object) As Boolean Implements IGH_Goo.CastFrom
      CastFrom = False
      Return CastFrom
    End Function

    ''' <summary>
    ''' Attempt to cast this GH_Field to a target type.
    ''' </summary>
    ''' <typeparam name="T">Target type.</typeparam>
    ''' <param name="target">Pointer to output object.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      Return False
    End Function

    ''' <summary>
    ''' Returns a Script Variable to the GH_Field object. This returns a copy of the element list.
    ''' </summary>
    ''' <returns>A new list holding the elements of this field.</returns>
    Public Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return New List(Of IGH_FieldElement)(m_elements)
    End Function

    Public ReadOnly Property TypeDescription() As String Implements IGH_Goo.TypeDescription
      Get
        Return "Represent a field of forces"
      End Get
    End Property

    Public ReadOnly Property TypeName() As String Implements IGH_Goo.TypeName
      Get
        Return "Field"
      End Get
    End Property

    Public Overrides Function ToString() As String Implements IGH_Goo.ToString
      If Elements Is Nothing Then
        Return "Empty Field"
      End If
      ' Chooses singular or plural wording by count; for example, three elements give "Field with
      ' 3 elements".
      Select Case Elements.Count
        Case 0
          Return "Empty Field"
        Case 1
          Return "Field with one element"
        Case Else
          Return String.Format("Field with {0} elements", Elements.Count)
      End Select
    End Function

    ''' <summary>
    ''' Evaluates the force at the given location.
    ''' </summary>
    Public Function TensorAt(location As Point3d) As Vector3d
      ' Starts from zero, so an empty field, or a point outside every limited element, yields the
      ' zero vector; SolveSteps treats that as no force.
      Dim rc As New Vector3d(Vector3d.Zero)
      For Each el As IGH_FieldElement In Elements
        ' A limited element contributes only inside its Limits box, while unlimited elements act
        ' everywhere. Example: two unlimited charges giving (1,0,0) and (0,2,0) at a point sum to
        ' (1,2,0).
        If el.IsLimited AndAlso Not el.Limits.Contains(location) Then
          Continue For
        End If
        rc += el.Force(location)
      Next
      Return rc
    End Function
    ''' <summary>
    ''' Evaluates the curvature at the given location. Not implemented.
    ''' </summary>
    ''' <param name="location">Point to query.</param>
    Public Function CurvatureAt(location As Point3d) As Double
      Throw New NotImplementedException("CurvatureAt() hasn't been implemented yet")
    End Function

    ''' <summary>
    ''' Extrapolates a single step from the location, using a defined solver method.
    ''' </summary>
    ''' <param name="location">Start location.</param>
    ''' <param name="factor">Integral step factor.</param>
    ''' <param name="method">Integral solver method.</param>
    ''' <returns>Resulting vector.</returns>
    Public Function SolveStep(location As Point3d, factor As Double, method As GH_DifferentialSolver) As Vector3d
      ' Dispatches to one integration rule; each returns the displacement to add to location for
      ' one step, scaled by factor. None or any unlisted value returns zero, which SolveSteps
      ' reads as no movement.
      Select Case method
        Case GH_DifferentialSolver.Euler
          Return SolveEuler(location, factor)
        Case GH_DifferentialSolver.RungeKutta2
          Return SolveRungeKutta2(location, factor)
        Case GH_DifferentialSolver.RungeKutta3
          Return SolveRungeKutta3(location, factor)
        Case GH_DifferentialSolver.RungeKutta4
          Return SolveRungeKutta4(location, factor)
        Case Else
          Return Vector3d.Zero
      End Select
    End Function
    ''' <summary>
    ''' Extrapolates a set of discrete solution steps from a location, using a predefined solver method.
    ''' </summary>
    ''' <param name="location">Start location.</param>
    ''' <param name="accuracy">Target step size. Use this to ensure the integral solver does not stray from the specified distance.</param>
    ''' <param name="count">Number of steps.</param>
    ''' <param name="method">Integral solver method.</param>
    ''' <returns>Resulting steps.</returns>
    Public Function SolveSteps(location As Point3d, accuracy As Double, count As Integer, method As GH_DifferentialSolver) As Point3dList
      ' An invalid start point yields an empty list, not a list holding the start.
      If Not location.IsValid Then
        Return New Point3dList()
      End If

      ' Clamping keeps the step-length bands below meaningful when accuracy is zero or negative.
      accuracy = Math.Max(accuracy, 0.000001)

      ' count is the total number of points including the start, and at least two are requested;
      ' the capacity leaves room for one more.
      count = Math.Max(count, 2)
      Dim rc As New Point3dList(count + 1)
      rc.Add(location)

      ' With no solver the result is just the start point.
      If method = GH_DifferentialSolver.None Then
        Return rc
      End If

      Dim pointA As Point3d = location
      Dim force As Vector3d = Vector3d.Zero
      ' stepFactor scales field vectors into displacements and carries over between iterations, so
      ' the step size keeps adapting along the path instead of resetting for each point.
      Dim stepFactor As Double = 1

      While rc.Count < count
        Dim res As Vector3d = SolveStep(pointA, stepFactor, method)

        ' A zero step means the solver found no force. If the factor had been shrunk it is doubled
        ' and retried; at factor 1 or above the trace ends. Example: a factor of 0.25 becomes 0.5,
        ' then 1.0, and a further zero step stops the loop.
        If res.IsZero Then
          If stepFactor < 1.0 Then
            stepFactor *= 2.0
            Continue While
          Else
            Exit While
          End If
        End If

        Dim l As Double = res.Length

        ' Step-length control against accuracy: longer than 3x halves the factor and retries
        ' without adding a point; 1.5x to 3x keeps the step but shrinks the factor by 0.9; under
        ' 0.25x grows it by 1.5 and retries; 0.25x to 0.5x keeps the step and grows it by 1.25.
        ' Example with accuracy 1: a step of 4 is retried at half factor, a step of 2 is kept.
        If l > 3 * accuracy Then
          stepFactor *= 0.5
          Continue While
        ElseIf l > 1.5 * accuracy Then
          stepFactor *= 0.9
        ElseIf l < 0.25 * accuracy Then
          stepFactor *= 1.5
          Continue While
        ElseIf l < 0.5 * accuracy Then
          stepFactor *= 1.25
        End If

        ' The reversal test needs a previous step, so the first step skips it. IsParallelTo
        ' returns -1 when the new step points opposite the previous one within the 45 degree
        ' ParallelThreshold; only then are the element-contact and tighter angle tests made, and
        ' either ends the trace before the step is added.
        If Not force.IsZero AndAlso force.IsParallelTo(res, ParallelThreshold) = -1 Then
          ' Terminate when reaching a field element.
          For Each e As IGH_FieldElement In Elements
            ' An element counts as reached within twice the accuracy; elements relying on the base
            ' IsCoincident never match.
            If e.IsCoincident(pointA, 2 * accuracy) Then
              Exit While
            End If
          Next

          ' Stop when we hit the beginning of a closed loop (11.25 degrees).
          If force.IsParallelTo(res, Math.PI / 16.0) = -1 Then
            Exit While
          End If
        End If
        Dim pointB As Point3d = pointA + res
        ' A step that leaves the point unchanged ends the trace, so no duplicate points are added.
        If pointA = pointB Then
          Exit While
        End If
        rc.Add(pointB)
        pointA = pointB
        ' The accepted step becomes the reference direction for the reversal test on the next
        ' iteration.
        force = res
      End While

      Return rc
    End Function

    ''' <summary>
    ''' Weights for the Runge-Kutta combinations; ParallelThreshold is 45 degrees, the looser angle
    ''' SolveSteps uses before its element and loop checks.
    ''' </summary>
    Private Const OneSixth As Double = 1.0 / 6.0
    Private Const OneThird As Double = 1.0 / 3.0
    Private Const ParallelThreshold As Double = 0.25 * Math.PI

    ''' <summary>
    ''' Explicit Euler: one field sample at p0, scaled by factor. A non-finite sample gives zero,
    ''' which SolveSteps answers by growing the factor or stopping.
    ''' </summary>
    Private Function SolveEuler(p0 As Point3d, factor As Double) As Vector3d
      Dim v0 As Vector3d = TensorAt(p0)
      If Not v0.IsValid Then
        Return Vector3d.Zero
      Else
        Return v0 * factor
      End If
    End Function
    ''' <summary>
    ''' Second-order rule: samples at p0 and at the Euler end point p0+v1, then averages. If the
    ''' second sample is invalid, the plain Euler step v1 is returned. Example: v1=(2,0,0) and
    ''' v2=(0,2,0) give (1,1,0).
    ''' </summary>
    Private Function SolveRungeKutta2(p0 As Point3d, factor As Double) As Vector3d
      Dim v1 As Vector3d = TensorAt(p0)
      If Not v1.IsValid Then
        Return Vector3d.Zero
      End If
      ' A zero first sample returns zero before probing further, which SolveSteps reads as no
      ' force at this point.
      If v1.IsZero Then
        Return Vector3d.Zero
      End If
      v1 *= factor

      Dim p1 As Point3d = p0 + v1
      Dim v2 As Vector3d = TensorAt(p1)
      If Not v2.IsValid Then
        Return v1
      End If
      v2 *= factor

      Return 0.5 * (v1 + v2)
    End Function
    ''' <summary>
    ''' Third-order rule: v1 at p0, v2 at the half step p0+v1/2, v3 at p0+v2, combined with weights
    ''' 1/6, 2/3 and 1/6. Invalid later samples count as zero instead of aborting, which shortens
    ''' the returned step.
    ''' </summary>
    Private Function SolveRungeKutta3(p0 As Point3d, factor As Double) As Vector3d
      Dim v1 As Vector3d = TensorAt(p0)
      If Not v1.IsValid Then
        Return Vector3d.Zero
      End If
      If (v1.IsZero = True) Then
        Return Vector3d.Zero
      End If
      v1 *= factor

      Dim p1 As Point3d = p0 + 0.5 * v1
      Dim v2 As Vector3d = TensorAt(p1)
      If Not v2.IsValid Then
        v2 = Vector3d.Zero
      End If
      v2 *= factor

      Dim p2 As Point3d = p0 + v2
      Dim v3 As Vector3d = TensorAt(p2)
      If Not v3.IsValid Then
        v3 = Vector3d.Zero
      End If
      v3 *= factor

      Return OneSixth * v1 + (2.0 * OneThird) * v2 + OneSixth * v3
    End Function
    ''' <summary>
    ''' Fourth-order rule: samples at p0, at two half steps and at one full step, weighted 1, 2, 2,
    ''' 1 over 6. Example: a uniform field (1,0,0) with factor 1 gives four equal samples and
    ''' returns (1,0,0). Invalid intermediate samples become zero.
    ''' </summary>
    Private Function SolveRungeKutta4(p0 As Point3d, factor As Double) As Vector3d
      Dim v1 As Vector3d = TensorAt(p0)
      If Not v1.IsValid Then
        Return Vector3d.Zero
      End If
      If (v1.IsZero = True) Then
        Return Vector3d.Zero
      End If
      v1 *= factor

      Dim p1 As Point3d = p0 + 0.5 * v1
      Dim v2 As Vector3d = TensorAt(p1)
      If Not v2.IsValid Then
        v2 = Vector3d.Zero
      End If
      v2 *= factor

      Dim p2 As Point3d = p0 + 0.5 * v2
      Dim v3 As Vector3d = TensorAt(p2)
      If Not v3.IsValid Then
        v3 = Vector3d.Zero
      End If
      v3 *= factor

      Dim p3 As Point3d = p0 + 1.0 * v3
      Dim v4 As Vector3d = TensorAt(p3)
      If Not v4.IsValid Then
        v4 = Vector3d.Zero
      End If
      v4 *= factor

      Return OneSixth * (v1 + (2.0 * v2) + (2.0 * v3) + v4)
    End Function

#End Region

#Region "serialization"
    ''' <summary>
    ''' Element i writes its class Guid as indexed "Id" item i and its data into chunk "Element" i;
    ''' Read pairs them by that shared index and uses Count to know how many to look for.
    ''' </summary>
    Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      writer.SetInt32("Count", m_elements.Count)
      For i As Integer = 0 To m_elements.Count - 1
        writer.SetGuid("Id", i, m_elements(i).ElementGuid)
        Dim w As GH_IWriter = writer.CreateChunk("Element", i)
        m_elements(i).Write(w)
      Next
      Return True
    End Function
    Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      ' Existing elements are dropped first, so reading replaces the field rather than merging
      ' into it.
      m_elements.Clear()
      Dim n As Integer = 0
      ' A missing Count leaves n at zero and the field empty.
      reader.TryGetInt32("Count", n)
      If n > 0 Then
        ' Registry from ElementGuid to class, rebuilt on every Read that has elements to restore.
        Dim dictionary As New SortedDictionary(Of Guid, Type)()

        ' GetCallingAssembly returns the assembly whose code called Read, so only public element
        ' classes exported by that assembly can be found.
        Dim coreAssembly As Reflection.Assembly = Reflection.Assembly.GetCallingAssembly
        Dim coreTypes As Type() = coreAssembly.GetExportedTypes
        Dim coreType As Type = GetType(IGH_FieldElement)

        For Each candidate As Type In coreTypes
          If Not candidate.IsClass OrElse candidate.IsAbstract Then
            Continue For
          End If
          If Not coreType.IsAssignableFrom(candidate) Then
            Continue For
          End If

          Try

            ' A throwaway instance is created only to ask for its ElementGuid, which needs a
            ' public parameterless constructor. Creation failures, and a second class reporting a
            ' Guid already in the dictionary (Add throws), are written to the console and skipped.
            Dim instance As IGH_FieldElement = TryCast(Activator.CreateInstance(candidate), IGH_FieldElement)
            If instance IsNot Nothing Then
              dictionary.Add(instance.ElementGuid, candidate)
            End If

          Catch ex As Exception
            Console.WriteLine(ex.Message)
          End Try
        Next

        ' Each saved element needs a readable Id, a known Guid, a creatable class, an Element
        ' chunk and a successful Read. Failing any of these drops that element silently, so the
        ' field can end up shorter than Count while Read still returns True.
        For i As Integer = 0 To n - 1
          Dim elementGuid As Guid = Guid.Empty
          If Not reader.TryGetGuid("Id", i, elementGuid) Then
            Continue For
          End If
          If Not dictionary.ContainsKey(elementGuid) Then
            Continue For
          End If
          Dim element As IGH_FieldElement = TryCast(Activator.CreateInstance(dictionary(elementGuid)), IGH_FieldElement)
          If element Is Nothing Then
            Continue For
          End If
          Dim r As GH_IReader = reader.FindChunk("Element", i)
          If r Is Nothing Then
            Continue For
          End If
          If Not element.Read(r) Then
            Continue For
          End If

          m_elements.Add(element)
        Next
      End If

      Return True
    End Function
#End Region

#Region " IGH_PreviewData "

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Starts empty and grows by union, so an empty field returns BoundingBox.Empty; each
        ' element supplies its box through its IGH_PreviewData side.
        Dim bbox As BoundingBox = BoundingBox.Empty
        For Each ele As IGH_FieldElement In m_elements
          bbox.Union(DirectCast(ele, IGH_PreviewData).ClippingBox)
        Next
        Return bbox
      End Get
    End Property
    ''' <summary>
    ''' Drawing is delegated to each element in list order; the field adds no geometry of its own.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      For Each ele As IGH_FieldElement In m_elements
        DirectCast(ele, IGH_PreviewData).DrawViewportMeshes(args)
      Next
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      For Each ele As IGH_FieldElement In m_elements
        DirectCast(ele, IGH_PreviewData).DrawViewportWires(args)
      Next
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Provides a base implementation for IGH_FieldElement elements.
  ''' </summary>
  Partial Public MustInherit Class GH_FieldElement
    Implements IGH_FieldElement
#Region " members "

    ''' <summary>
    ''' By default an element is unlimited and acts everywhere; TensorAt consults Limits only when
    ''' IsLimited is True.
    ''' </summary>
    Private m_isLimited As Boolean = False
    Private m_limits As Box = Box.Empty

#End Region

#Region " constructors "

    Protected Sub New()

    End Sub

#End Region

#Region " properties "

    Public Overridable Property IsLimited As Boolean Implements IGH_FieldElement.IsLimited
      Get
        Return m_isLimited
      End Get
      Set(value As Boolean)
        m_isLimited = value
      End Set
    End Property

    Public Overridable Property Limits As Box Implements IGH_FieldElement.Limits
      Get
        Return m_limits
      End Get
      Set(value As Box)
        m_limits = value
      End Set
    End Property

#End Region

#Region " methods "

    ''' <summary>
    ''' The default reports no coincidence, so SolveSteps never stops at an element that does not
    ''' override this.
    ''' </summary>
    Public Overridable Function IsCoincident(point As Point3d, tolerance As Double) As Boolean Implements IGH_FieldElement.IsCoincident
      Return False
    End Function

    ''' <summary>
    ''' Subclasses return the force at a location; GH_Field.TensorAt sums these.
    ''' </summary>
    Public MustOverride Function Force(location As Point3d) As Vector3d Implements IGH_FieldElement.Force

#End Region

#Region " IO "

    ''' <summary>
    ''' Identifies the element class; saved fields store it to rebuild their elements.
    ''' </summary>
    Public MustOverride ReadOnly Property ElementGuid As Guid Implements IGH_FieldElement.ElementGuid
    ''' <summary>
    ''' The region this element acts on.
    ''' </summary>
    Public MustOverride ReadOnly Property BoundingBox As BoundingBox
    Public MustOverride Function Duplicate() As IGH_FieldElement Implements IGH_FieldElement.Duplicate
    ''' <summary>
    ''' Writes a nested "Limits" chunk inside the given writer. Subclasses write their own keys
    ''' first and then call this, so their values and the Limits chunk share one element chunk.
    ''' </summary>
    Public Overridable Function Write(writer As GH_IWriter) As Boolean Implements IGH_FieldElement.Write
      Dim chunk As GH_IWriter = writer.CreateChunk("Limits")
      chunk.SetBoolean("IsLimited", IsLimited)
      ' Store limits. In the future, we may have to support all sorts of limits.
      ' In that case, we should add the ability to store a CommonObject as an abstract property.
      Dim limitsGoo As New GH_Box(Limits)
      limitsGoo.Write(chunk)
      Return True
    End Function
    ''' <summary>
    ''' If the Limits chunk is absent, the element reverts to unlimited with an empty box; when
    ''' present, the flag is read straight into the field and the box through GH_Box.
    ''' </summary>
    Public Overridable Function Read(reader As GH_IReader) As Boolean Implements IGH_FieldElement.Read
      Dim chunk As GH_IReader = reader.FindChunk("Limits")
      If chunk IsNot Nothing Then
        chunk.TryGetBoolean("IsLimited", m_isLimited)

        Dim limitsGoo As New GH_Box()
        limitsGoo.Read(chunk)
        m_limits = limitsGoo.Value
      Else
        IsLimited = False
        Limits = Box.Empty
      End If
      Return True
    End Function

#End Region

#Region " IPreviewData "
    ''' <summary>
    ''' The preview clipping box is the subclass's BoundingBox; the draw methods below do nothing
    ''' unless overridden.
    ''' </summary>
    Public Overridable ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return BoundingBox
      End Get
    End Property
    Public Overridable Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_FieldElement.DrawViewportMeshes
    End Sub
    Public Overridable Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_FieldElement.DrawViewportWires
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Represents a generic point charge.
  ''' </summary>
  Public Class GH_PointCharge
    Inherits GH_FieldElement

#Region " members "

    ''' <summary>
    ''' Defaults give an inverse-square source of unit strength; Location starts at the origin.
    ''' </summary>
    Private m_location As Point3d
    Private m_decay As Double = 2.0
    Private m_charge As Double = 1.0

#End Region

#Region " constructors "

    Public Sub New()
      MyBase.New()

    End Sub

#End Region

#Region " properties "

    ''' <summary>
    ''' Copies the base limits and the charge's own values; all are value types, so the copy is
    ''' independent of this element.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_FieldElement
      Return New GH_PointCharge With {
        .IsLimited = IsLimited,
        .Limits = Limits,
        .Location = Location,
        .Charge = Charge,
        .Decay = Decay}
    End Function

    Public Property Location() As Point3d
      Get
        Return m_location
      End Get
      Set(value As Point3d)
        m_location = value
      End Set
    End Property

    Public Property Charge() As Double
      Get
        Return m_charge
      End Get
      Set(value As Double)
        m_charge = value
      End Set
    End Property
    Public Property Decay() As Double
      Get
        Return m_decay
      End Get
      Set(value As Double)
        m_decay = value
      End Set
    End Property

    ''' <summary>
    ''' Fixed Guid that GH_Field.Read uses to find this class again; changing it leaves previously
    ''' saved point charges unmatched.
    ''' </summary>
    Public Overrides ReadOnly Property ElementGuid As Guid
      Get
        Return New Guid("{5235BB94-AF80-461d-A1CB-358C55C40D1E}")
      End Get
    End Property

    ''' <summary>
    ''' A zero-size box at the charge, which still adds that point to the field's clipping box.
    ''' </summary>
    Public Overrides ReadOnly Property BoundingBox As BoundingBox
      Get
        Return New BoundingBox(m_location, m_location)
      End Get
    End Property

#End Region

#Region " methods "

    ''' <summary>
    ''' SolveSteps calls this with twice its accuracy to stop a path that reaches the charge.
    ''' </summary>
    Public Overrides Function IsCoincident(point As Point3d, tolerance As Double) As Boolean
      Return (Location.DistanceTo(point) <= tolerance)
    End Function

#End Region

#Region " force "

    ''' <summary>
    ''' Evaluates the force acting at the given location.
    ''' </summary>
    Public Overrides Function Force(location As Point3d) As Vector3d
      ' A zero charge contributes nothing, skipping the distance math.
      If (m_charge = 0) Then
        Return Vector3d.Zero
      End If

      Dim dir As Vector3d = location - m_location
      ' At the charge itself the direction is undefined and the distance would divide by zero, so
      ' zero is returned.
      If (dir.IsTiny(1.0E-64)) Then
        Return Vector3d.Zero
      End If

      Dim dist As Double = dir.Length
      Dim scale As Double = 0.0

      ' Magnitude is charge / dist^decay along the unit vector from the charge to the location, so
      ' a positive charge pushes away and a negative one pulls in. Example: charge 1, decay 2,
      ' location 2 units along X gives (0.25,0,0). Decay 1 is handled as a plain reciprocal.
      If (m_decay = 1.0) Then
        scale = 1.0 / dist
      Else
        scale = 1.0 / (dist ^ m_decay)
      End If

      dir.Unitize()
      dir *= scale * m_charge

      Return dir
    End Function

#End Region

#Region " IO "

    ''' <summary>
    ''' Stores location, charge and decay as flat keys in the element chunk, then appends the limits
    ''' through the base.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetDouble("X", Location.X)
      writer.SetDouble("Y", Location.Y)
      writer.SetDouble("Z", Location.Z)
      writer.SetDouble("Charge", Charge)
      writer.SetDouble("Decay", Decay)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Reset to the constructor defaults before the optional reads below; coordinates start at
      ' zero through Nothing.
      Charge = 1.0
      Decay = 2.0

      Dim x As Double = Nothing
      reader.TryGetDouble("X", x)

      Dim y As Double = Nothing
      reader.TryGetDouble("Y", y)

      Dim z As Double = Nothing
      reader.TryGetDouble("Z", z)

      Location = New Point3d(x, y, z)
      reader.TryGetDouble("Charge", m_charge)
      reader.TryGetDouble("Decay", m_decay)

      Return MyBase.Read(reader)
    End Function

#End Region

#Region " IPreviewData "

    Public Overrides Sub DrawViewportWires(args As GH_PreviewWireArgs)
      Dim scale As Double = Nothing
      ' The screen scale is pixels per world unit at the charge; without a usable scale, a plain X
      ' point is drawn instead.
      If Not args.Viewport.GetWorldToScreenScale(Location, scale) OrElse scale <= 0.0 Then
        args.Pipeline.DrawPoint(Location, PointStyle.X, 4, args.Color)
        Return
      End If

      Dim pl As Plane = Nothing
      ' The circles lie in the near frustum plane so they face the viewer; without that plane the
      ' X point fallback is used.
      If Not args.Viewport.GetFrustumNearPlane(pl) Then
        args.Pipeline.DrawPoint(Location, PointStyle.X, 4, args.Color)
        Return
      End If

      pl.Origin = Location

      ' scale is pixels per world unit, so these radii are 3, 6 and 12 pixels on screen. Example:
      ' at 2 pixels per unit, s1 is 1.5 units.
      Dim s1 As Double = (3.0 / scale)
      Dim s2 As Double = (6.0 / scale)
      Dim s3 As Double = (12.0 / scale)

      args.Pipeline.DrawCircle(New Circle(pl, s1), args.Color, 2)
      args.Pipeline.DrawCircle(New Circle(pl, s2), args.Color, 2)

      ' The sign of the charge chooses the glyph. Zero draws one diagonal stroke across the
      ' 6-pixel square. Positive draws four markers at the 12-pixel corners with outward
      ' directions and an extra Math.PI argument. Negative draws four markers at the 6-pixel
      ' corners.
      If Charge = 0.0 Then
        Dim a As Point3d = pl.PointAt(s2, s2, 0)
        Dim b As Point3d = pl.PointAt(-s2, -s2, 0)
        args.Pipeline.DrawLine(a, b, args.Color, 2)
      ElseIf Charge > 0.0 Then
        Dim a As Point3d = pl.PointAt(s3, s3, 0)
        Dim b As Point3d = pl.PointAt(-s3, s3, 0)
        Dim c As Point3d = pl.PointAt(-s3, -s3, 0)
        Dim d As Point3d = pl.PointAt(s3, -s3, 0)

        args.Pipeline.DrawMarker(a, a - Location, args.Color, 2, 10.0, Math.PI)
        args.Pipeline.DrawMarker(b, b - Location, args.Color, 2, 10.0, Math.PI)
        args.Pipeline.DrawMarker(c, c - Location, args.Color, 2, 10.0, Math.PI)
        args.Pipeline.DrawMarker(d, d - Location, args.Color, 2, 10.0, Math.PI)
      Else
        Dim a As Point3d = pl.PointAt(s2, s2, 0)
        Dim b As Point3d = pl.PointAt(-s2, s2, 0)
        Dim c As Point3d = pl.PointAt(-s2, -s2, 0)
        Dim d As Point3d = pl.PointAt(s2, -s2, 0)

        args.Pipeline.DrawMarker(a, a - Location, args.Color, 2, 10.0)
        args.Pipeline.DrawMarker(b, b - Location, args.Color, 2, 10.0)
        args.Pipeline.DrawMarker(c, c - Location, args.Color, 2, 10.0)
        args.Pipeline.DrawMarker(d, d - Location, args.Color, 2, 10.0)
      End If
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Represents a generic line charge.
  ''' </summary>
  Public Class GH_LineCharge
    Inherits GH_FieldElement

#Region " members "

    ''' <summary>
    ''' Segment starts as a zero-length line at the origin with unit charge.
    ''' </summary>
    Private m_segment As Line
    Private m_charge As Double = 1.0

#End Region

#Region " constructors "

    Public Sub New()
      MyBase.New()

    End Sub

#End Region

#Region " properties "

    ''' <summary>
    ''' Copies the base limits along with the segment and charge, all value types.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_FieldElement
      Return New GH_LineCharge With {
        .IsLimited = IsLimited,
        .Limits = Limits,
        .Segment = Segment,
        .Charge = Charge}
    End Function

    Public Property Segment() As Line
      Get
        Return m_segment
      End Get
      Set(value As Line)
        m_segment = value
      End Set
    End Property

    Public Property Charge() As Double
      Get
        Return m_charge
      End Get
      Set(value As Double)
        m_charge = value
      End Set
    End Property

    ''' <summary>
    ''' Fixed Guid that GH_Field.Read uses to find this class again; changing it leaves previously
    ''' saved line charges unmatched.
    ''' </summary>
    Public Overrides ReadOnly Property ElementGuid As Guid
      Get
        Return New Guid("{0C3CF56B-71B7-491c-A1D1-01ED31DA325A}")
      End Get
    End Property

    Public Overrides ReadOnly Property BoundingBox As BoundingBox
      Get
        Return m_segment.BoundingBox
      End Get
    End Property

#End Region

#Region " methods "

    ''' <summary>
    ''' Distance is measured to the finite segment, not the infinite line, because the second
    ''' argument is True.
    ''' </summary>
    Public Overrides Function IsCoincident(point As Point3d, tolerance As Double) As Boolean
      Return (Segment.DistanceTo(point, True) <= tolerance)
    End Function

#End Region

#Region " force "

    ''' <summary>
    ''' Evaluates the force acting at the given location.
    ''' </summary>
    Public Overrides Function Force(location As Point3d) As Vector3d
      ' Evaluated for a unit test charge at location; if the closed-form integral cannot be
      ' evaluated, force0 stays zero because ElectricForce clears it first.
      Dim force0 As Vector3d = Nothing
      ElectricForce(Segment, Charge, location, 1, force0)
      Return force0
    End Function

    ''' <summary>
    ''' Computes ∫ -dt / (sqrt(t^2 + a*t + b) * (t + c))^2
    ''' </summary>
    Private Shared Function DefiniteIntegralHelper(a As Double, b As Double, c As Double, t0 As Double, t1 As Double, ByRef result As Double) As Boolean
      ' Evaluates a closed-form antiderivative at t1 and t0 and subtracts. The quadratic t^2+a*t+b
      ' is a normalised squared distance, so a negative value at either end is rejected. den is
      ' its discriminant a^2-4b, and a near-zero denominator at either end also fails, leaving
      ' result at zero.
      result = 0.0

      Dim tMin As Double = (t0 * (t0 + a) + b)
      If (tMin < 0.0) Then
        Return False
      End If
      Dim tMax As Double = (t1 * (t1 + a) + b)
      If (tMax < 0.0) Then
        Return False
      End If

      Dim tMinNum As Double = (2.0 * t0 * a - 4.0 * t0 * c - 2.0 * a * c + 4.0 * b)
      Dim tMaxNum As Double = (2.0 * t1 * a - 4.0 * t1 * c - 2.0 * a * c + 4.0 * b)
      Dim den As Double = (a * a - 4.0 * b)

      Dim denMin As Double = (den * Math.Sqrt(tMin))
      If (Math.Abs(denMin) < 1.0E-20) Then
        Return False
      End If
      Dim denMax As Double = (den * Math.Sqrt(tMax))
      If (Math.Abs(denMax) < 1.0E-20) Then
        Return False
      End If

      result = (((tMaxNum / denMax) - (tMinNum / denMin)))
      Return True
    End Function
    ''' <summary>
    ''' Computes ∫ -dt / (sqrt(t^2 + a*t + b))^3
    ''' </summary>
    Private Shared Function DefiniteIntegralHelper2(a As Double, b As Double, c As Double, t0 As Double, t1 As Double, ByRef result As Double) As Boolean
      ' Used when the direction component is nearly zero, so the component's numerator is the
      ' constant c. It applies the same range and denominator checks and scales the antiderivative
      ' difference by -c.
      result = 0.0

      Dim tMin As Double = (t0 * (t0 + a) + b)
      If (tMin < 0.0) Then
        Return False
      End If
      Dim tMax As Double = (t1 * (t1 + a) + b)
      If (tMax < 0.0) Then
        Return False
      End If

      Dim den As Double = (a * a - 4.0 * b)

      Dim denMin As Double = (den * Math.Sqrt(tMin))
      If (Math.Abs(denMin) < 1.0E-20) Then
        Return False
      End If
      Dim denMax As Double = (den * Math.Sqrt(tMax))
      If (Math.Abs(denMax) < 1.0E-20) Then
        Return False
      End If

      Dim tMinNum As Double = (2.0 * a + 4.0 * t0)
      Dim tMaxNum As Double = (2.0 * a + 4.0 * t1)

      result = -c * ((tMaxNum / denMax) - (tMinNum / denMin))
      Return True
    End Function
    ''' <summary>
    ''' The squared length of ptB + t*ptA is a*t^2 + 2*b*t + c = a*(t^2 + a1*t + b1), so a1 and b1
    ''' normalise the quadratic, and k / a^1.5 is applied at the end. Example: ptA=(1,0,0),
    ''' ptB=(0,1,0) give a=1, b=0, c=1, hence t^2+1. A direction with a below 1e-20 fails.
    ''' </summary>
    Private Shared Function DefiniteVectorIntegralHelper(ptA As Vector3d, ptB As Vector3d, k As Double, t0 As Double, t1 As Double, ByRef ptResult As Vector3d) As Boolean
      ptResult = Vector3d.Zero
      Dim a As Double = (ptA * ptA)
      Dim b As Double = (ptA * ptB)
      Dim c As Double = (ptB * ptB)

      If (a < 1.0E-20) Then
        Return False
      End If

      Dim a1 As Double = (2.0 * b / a)
      Dim b1 As Double = (c / a)

      ' With no X part in the direction, ptA.X cannot divide ptB.X, so the constant ptB.X goes to
      ' the second helper. Otherwise the component is factored as ptA.X*(t + c1), and ptA.X is
      ' multiplied back after integrating.
      If (Math.Abs(ptA.X) < 1.0E-20) Then
        Dim i As Double = Nothing
        If (Not DefiniteIntegralHelper2(a1, b1, ptB.X, t0, t1, i)) Then
          Return False
        End If
        ptResult.X = i
      Else
        Dim c1 As Double = (ptB.X / ptA.X)
        Dim i As Double = Nothing

        If (Not DefiniteIntegralHelper(a1, b1, c1, t0, t1, i)) Then
          Return False
        End If

        ptResult.X = i
        ptResult.X = ptResult.X * ptA.X
      End If

      ' The Y and Z components use the same split; a failure in any component returns False, and
      ' ElectricForce then leaves its result at zero.
      If (Math.Abs(ptA.Y) < 1.0E-20) Then
        Dim i As Double = Nothing
        If (Not DefiniteIntegralHelper2(a1, b1, ptB.Y, t0, t1, i)) Then
          Return False
        End If
        ptResult.Y = i
      Else
        Dim c1 As Double = (ptB.Y / ptA.Y)
        Dim i As Double = Nothing
        If (Not DefiniteIntegralHelper(a1, b1, c1, t0, t1, i)) Then
          Return False
        End If
        ptResult.Y = i
        ptResult.Y = ptResult.Y * ptA.Y
      End If

      If (Math.Abs(ptA.Z) < 1.0E-20) Then
        Dim i As Double = Nothing
        If (Not DefiniteIntegralHelper2(a1, b1, ptB.Z, t0, t1, i)) Then
          Return False
        End If
        ptResult.Z = i
      Else
        Dim c1 As Double = (ptB.Z / ptA.Z)
        Dim i As Double = Nothing
        If (Not DefiniteIntegralHelper(a1, b1, c1, t0, t1, i)) Then
          Return False
        End If
        ptResult.Z = i
        ptResult.Z = ptResult.Z * ptA.Z
      End If

      ptResult = ptResult * (k / (Math.Sqrt(a) * a))
      Return True
    End Function
    ''' <summary>
    ''' The segment is parametrised as From + t*(To - From) for t from 0 to 1. b1 is the offset from
    ''' the point to From, and k = -lineCharge*pointCharge scales the integral.
    ''' </summary>
    Private Shared Function ElectricForce(line As Line, lineCharge As Double, point As Point3d, pointCharge As Double, ByRef result As Vector3d) As Boolean
      result = Vector3d.Zero
      Dim dir As Vector3d = line.Direction

      ' When the line runs more along Y than X, X and Y are swapped in both line and point so the
      ' computation treats the larger one as X. Line and Point3d arrive as value copies, so the
      ' caller's segment is untouched, and the result's X and Y are swapped back below.
      Dim reverse As Boolean = (Math.Abs(dir.X) < Math.Abs(dir.Y))
      Dim w As Double = Nothing
      If reverse Then
        w = line.FromX
        line.FromX = line.FromY
        line.FromY = w
        w = line.ToX
        line.ToX = line.ToY
        line.ToY = w
        w = point.X
        point.X = point.Y
        point.Y = w
      End If

      Dim a1 As Vector3d = (line.To - line.From)
      Dim b1 As Vector3d = (line.From - point)
      Dim k As Double = (-lineCharge * pointCharge)

      Dim pt3 As Vector3d = Nothing
      If (Not DefiniteVectorIntegralHelper(a1, b1, k, 0.0, 1.0, pt3)) Then
        Return False
      End If

      result = pt3
      If reverse Then
        w = result.X
        result.X = result.Y
        result.Y = w
      End If
      Return True
    End Function

#End Region

#Region " IO "

    ''' <summary>
    ''' Stores both endpoints and the charge as flat keys, then appends the limits through the base.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetDouble("X0", Segment.FromX)
      writer.SetDouble("Y0", Segment.FromY)
      writer.SetDouble("Z0", Segment.FromZ)
      writer.SetDouble("X1", Segment.ToX)
      writer.SetDouble("Y1", Segment.ToY)
      writer.SetDouble("Z1", Segment.ToZ)
      writer.SetDouble("Charge", Charge)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Charge is reset to its default before the optional read; missing coordinates stay zero
      ' through Nothing.
      Charge = 1.0

      Dim x0 As Double = Nothing
      reader.TryGetDouble("X0", x0)

      Dim y0 As Double = Nothing
      reader.TryGetDouble("Y0", y0)

      Dim z0 As Double = Nothing
      reader.TryGetDouble("Z0", z0)

      Dim x1 As Double = Nothing
      reader.TryGetDouble("X1", x1)

      Dim y1 As Double = Nothing
      reader.TryGetDouble("Y1", y1)

      Dim z1 As Double = Nothing
      reader.TryGetDouble("Z1", z1)

      Segment = New Line(x0, y0, z0, x1, y1, z1)
      reader.TryGetDouble("Charge", m_charge)

      Return MyBase.Read(reader)
    End Function

#End Region

#Region " IPreviewData "

    Public Overrides Sub DrawViewportWires(args As GH_PreviewWireArgs)
      Dim scale0 As Double = Nothing
      ' Each endpoint gets its own screen scale because in perspective views the two ends can lie
      ' at different depths. If either scale or the near plane is unavailable, only the bare
      ' segment is drawn.
      If Not args.Viewport.GetWorldToScreenScale(Segment.From, scale0) OrElse scale0 <= 0.0 Then
        args.Pipeline.DrawLine(Segment, args.Color, 2)
        Return
      End If

      Dim scale1 As Double = Nothing
      If Not args.Viewport.GetWorldToScreenScale(Segment.To, scale1) OrElse scale1 <= 0.0 Then
        args.Pipeline.DrawLine(Segment, args.Color, 2)
        Return
      End If

      Dim pl As Plane = Nothing
      If Not args.Viewport.GetFrustumNearPlane(pl) Then
        args.Pipeline.DrawLine(Segment, args.Color, 2)
        Return
      End If

      ' A 3-pixel circle in the view-facing plane marks each end, then the segment itself is drawn
      ' over them.
      pl.Origin = Segment.From
      Dim r0 As Double = 3.0 / scale0
      args.Pipeline.DrawCircle(New Circle(pl, r0), args.Color, 2)

      pl.Origin = Segment.To
      Dim r1 As Double = 3.0 / scale1
      args.Pipeline.DrawCircle(New Circle(pl, r1), args.Color, 2)

      args.Pipeline.DrawLine(Segment, args.Color, 2)
    End Sub

#End Region

  End Class

End Namespace
