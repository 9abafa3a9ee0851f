Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_CurveGetter

  ''' <summary>
  ''' One mode flag for both curve getters, kept across calls. It starts in reference mode.
  ''' </summary>
  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Prompts for a single curve, either referenced from the document or copied.
  ''' </summary>
  ''' <returns>A GH_Curve on success, or Nothing on failure.</returns>
  Public Function GetCurve() As GH_Curve
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Curve to reference", "Curve to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))
      go.GeometryFilter = ObjectType.Curve

      Dim res As GetResult = go.Get()
      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Return Create(go.Object(0))
      Else
        Return Nothing
      End If
    Loop
  End Function

  ''' <summary>
  ''' Prompts for one or more curves, either referenced from the document or copied.
  ''' </summary>
  ''' <returns>A list of GH_Curve on success, or Nothing on failure.</returns>
  Public Function GetCurves() As List(Of GH_Curve)
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Curves to reference", "Curves to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))
      go.GeometryFilter = ObjectType.Curve

      Dim res As GetResult = go.GetMultiple(1, 0)
      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_Curve)
        For i As Integer = 0 To go.ObjectCount - 1
          Dim item As GH_Curve = Create(go.Object(i))
          If item IsNot Nothing Then list.Add(item)
        Next
        Return list
      Else
        Return Nothing
      End If
    Loop
  End Function

  Private Function Create(objRef As ObjRef) As GH_Curve
    If m_reference Then Return New GH_Curve(objRef.ObjectId)
    Dim curve As Rhino.Geometry.Curve = objRef.Curve()
    If curve Is Nothing Then Return Nothing
    Return New GH_Curve(curve.DuplicateCurve())
  End Function

End Module
End Namespace
