Namespace Grasshopper.GUI
Public NotInheritable Class EH_WindowsControlUtil
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Turn off compatible (legacy GDI+) text rendering on a control.
  ''' </summary>
  ''' <param name="iControl"></param>
  ''' <remarks></remarks>
  Public Shared Sub FixTextRenderingDefault(ByVal iControl As Control)
    If iControl Is Nothing Then Exit Sub
    ' Found by reflection because UseCompatibleTextRendering is not declared on Control; controls
    ' without the setter are left unchanged, and only the first match is invoked.
    Dim methods() As Reflection.MethodInfo = iControl.GetType().GetMethods()
    For Each meth As System.Reflection.MethodInfo In methods
      If meth.Name.Equals("set_UseCompatibleTextRendering", StringComparison.OrdinalIgnoreCase) Then
        meth.Invoke(iControl, Reflection.BindingFlags.SetProperty, Nothing, New Object() {False}, Nothing)
        Exit For
      End If
    Next
  End Sub
  ''' <summary>
  ''' Fix text rendering on this collection of controls.
  ''' </summary>
  ''' <param name="iControls"></param>
  ''' <remarks></remarks>
  Public Shared Sub FixTextRenderingDefault(ByVal iControls As Control.ControlCollection)
    If iControls Is Nothing Then Exit Sub
    If iControls.Count = 0 Then Exit Sub

    Dim C As Control
    For Each C In iControls
      FixTextRenderingDefault(C)
      ' Recurses into child controls so the whole tree is covered; empty collections return at
      ' once.
      FixTextRenderingDefault(C.Controls)
    Next
  End Sub

End Class
End Namespace
