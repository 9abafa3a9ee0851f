' Lets the user pick one or many annotation objects of a chosen dimension type in the Rhino
' document, and wraps them as Grasshopper goo values. Each per-type module passes its own mode
' flag ByRef into the shared generic routines. Those routines prompt again and again until an
' object is picked or the prompt ends, and they switch between reference and copy mode when the
' Mode option is clicked. The final mode is written back into the module field, so the next call
' starts in the mode last chosen.
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Grasshopper.Kernel

Namespace Grasshopper.Getters
Friend Class GH_DimensionGetter

  ''' <summary>
  ''' Returns Nothing when the prompt is cancelled or ends any other way, when the picked geometry
  ''' is not a GeometryType, or when conversion fails. In copy mode the goo is built from the
  ''' geometry itself by the primary conversion; in reference mode it is built from the object id
  ''' and RhinoObjectType by the secondary conversion.
  ''' </summary>
  Friend Shared Function GetDimension(Of GooType As GH_Dimension, GeometryType As Dimension, RhinoObjectType As DimensionObject)(ByRef reference As Boolean) As GooType
    Dim go As GetObject
    Do
      'Simple Dimension select
      go = New GetObject()
      If reference Then
        go.SetCommandPrompt("Dimension to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Dimension to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.Annotation
      ' Narrows the annotation filter to geometry of the requested dimension type or a type
      ' derived from it.
      go.SetCustomGeometryFilter(Function(ByVal o As Rhino.DocObjects.RhinoObject, ByVal g As Rhino.Geometry.GeometryBase, ByVal ci As Rhino.Geometry.ComponentIndex) TypeOf g Is GeometryType)

      Select Case go.Get()
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          ' Clicking the Mode option flips the flag and loops to prompt again; because reference
          ' is ByRef, the caller sees the new mode too.
          reference = Not reference
        Case Else
          Return Nothing
      End Select
    Loop

    Dim rhObject As ObjRef = go.Object(0)
    ' TryCast yields Nothing rather than throwing if the geometry is not the requested type, which
    ' the next check turns into a Nothing result.
    Dim geoBase As GeometryType = TryCast(rhObject.Geometry(), GeometryType)
    If geoBase Is Nothing Then
      Return Nothing
    End If

    Dim gooValue As GooType = Nothing
    If Not reference Then
      If GH_Convert.ToGHDimension_Primary(Of GooType)(geoBase, gooValue) Then
        Return gooValue
      End If
    Else
      If GH_Convert.ToGHDimension_Secondary(Of GooType, RhinoObjectType)(rhObject.ObjectId, gooValue) Then
        Return gooValue
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Follows the same flow as GetDimension but for several objects. It returns Nothing on cancel;
  ''' otherwise it returns a list that may be shorter than the selection, because objects with the
  ''' wrong geometry or a failed conversion are skipped.
  ''' </summary>
  Friend Shared Function GetDimensions(Of GooType As GH_Dimension, GeometryType As Dimension, RhinoObjectType As DimensionObject)(ByRef reference As Boolean) As List(Of GooType)
    Dim go As GetObject
    Do
      go = New GetObject()
      'Simple Dimension select
      If reference Then
        go.SetCommandPrompt("Dimensions to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Dimensions to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.Annotation
      go.SetCustomGeometryFilter(Function(ByVal o As Rhino.DocObjects.RhinoObject, ByVal g As Rhino.Geometry.GeometryBase, ByVal ci As Rhino.Geometry.ComponentIndex) TypeOf g Is GeometryType)

      ' A minimum of 1 and a maximum of 0 mean at least one object, with no upper limit.
      Select Case go.GetMultiple(1, 0)
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          reference = Not reference
        Case Else
          Return Nothing
      End Select
    Loop

    Dim list As List(Of GooType) = New List(Of GooType)()
    ' For example, picking three dimensions where one fails conversion yields a list of two items.
    For i As Integer = 0 To go.ObjectCount - 1
      Dim rhObject As ObjRef = go.[Object](i)
      Dim geoBase As GeometryType = TryCast(rhObject.Geometry(), GeometryType)
      If geoBase IsNot Nothing Then
        Dim gooValue As GooType = Nothing
        If Not reference Then
          If GH_Convert.ToGHDimension_Primary(Of GooType)(geoBase, gooValue) Then
            If TypeOf gooValue Is GooType Then
              list.Add(gooValue)
            End If
          End If
        Else
          If GH_Convert.ToGHDimension_Secondary(Of GooType, RhinoObjectType)(rhObject.ObjectId, gooValue) Then
            If TypeOf gooValue Is GooType Then
              list.Add(gooValue)
            End If
          End If
        End If
      End If
    Next

    Return list
  End Function
End Class

''' <summary>
''' Binds the generic helpers to the angular dimension types; each module below follows the same
''' pattern with its own types and its own mode flag.
''' </summary>
Public Module GH_AngularDimensionGetter
  ''' <summary>
  ''' Starts in reference mode and is shared by both getters in this module, so the last mode chosen
  ''' carries over to later calls.
  ''' </summary>
  Private m_reference As Boolean = True

  Public Function GetAngularDimension() As GH_AngularDimension
    Return GH_DimensionGetter.GetDimension(Of GH_AngularDimension, AngularDimension, AngularDimensionObject)(m_reference)
  End Function

  Public Function GetAngularDimensions() As List(Of GH_AngularDimension)
    Return GH_DimensionGetter.GetDimensions(Of GH_AngularDimension, AngularDimension, AngularDimensionObject)(m_reference)
  End Function
End Module

Public Module GH_CentermarkGetter
  Private m_reference As Boolean = True

  Public Function GetCentermark() As GH_Centermark
    Return GH_DimensionGetter.GetDimension(Of GH_Centermark, Centermark, CentermarkObject)(m_reference)
  End Function

  Public Function GetCentermarks() As List(Of GH_Centermark)
    Return GH_DimensionGetter.GetDimensions(Of GH_Centermark, Centermark, CentermarkObject)(m_reference)
  End Function
End Module

Public Module GH_LinearDimensionGetter
  Private m_reference As Boolean = True

  Public Function GetLinearDimension() As GH_LinearDimension
    Return GH_DimensionGetter.GetDimension(Of GH_LinearDimension, LinearDimension, LinearDimensionObject)(m_reference)
  End Function

  Public Function GetLinearDimensions() As List(Of GH_LinearDimension)
    Return GH_DimensionGetter.GetDimensions(Of GH_LinearDimension, LinearDimension, LinearDimensionObject)(m_reference)
  End Function
End Module

Public Module GH_OrdinateDimensionGetter
  Private m_reference As Boolean = True

  Public Function GetOrdinateDimension() As GH_OrdinateDimension
    Return GH_DimensionGetter.GetDimension(Of GH_OrdinateDimension, OrdinateDimension, OrdinateDimensionObject)(m_reference)
  End Function

  Public Function GetOrdinateDimensions() As List(Of GH_OrdinateDimension)
    Return GH_DimensionGetter.GetDimensions(Of GH_OrdinateDimension, OrdinateDimension, OrdinateDimensionObject)(m_reference)
  End Function
End Module

Public Module GH_RadialDimensionGetter
  Private m_reference As Boolean = True

  Public Function GetRadialDimension() As GH_RadialDimension
    Return GH_DimensionGetter.GetDimension(Of GH_RadialDimension, RadialDimension, RadialDimensionObject)(m_reference)
  End Function

  Public Function GetRadialDimensions() As List(Of GH_RadialDimension)
    Return GH_DimensionGetter.GetDimensions(Of GH_RadialDimension, RadialDimension, RadialDimensionObject)(m_reference)
  End Function
End Module
End Namespace
