Imports System
Imports System.Reflection
Imports System.Diagnostics
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CompilerServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper
''' <summary>
''' Provides static functions in order to retrieve templates.
''' </summary>
Public NotInheritable Class Utility
  Private Shared _absoluteTolerance As Double = 0.01
  ''' <summary>
  ''' Fallbacks used only while no Rhino document is active. The angle value is kept in degrees, the
  ''' unit DocumentAngleTolerance returns.
  ''' </summary>
  Private Shared _angleToleranceDegrees As Double = Rhino.RhinoMath.ToDegrees(Rhino.RhinoMath.DefaultAngleTolerance)
  Private Shared _modelUnits As String = Rhino.UnitSystem.Millimeters.ToString()
  Private Sub New()
    'No objects are created from this static class
  End Sub

#Region "document properties"
  ''' <summary>
  ''' Provides a way to setup the current tolerance
  ''' settings for components to use during their
  ''' initialization when running on Rhino headless
  ''' </summary>
  ''' <returns>Absolute tolerance value</returns>
  Public Shared Function DocumentTolerance() As Double
    ' The active document is checked on every call, so its settings always win over the fallbacks
    ' once a document exists.
    Dim rc As Double = _absoluteTolerance
    Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
    If Not doc Is Nothing Then
      rc = doc.ModelAbsoluteTolerance
    End If
    Return rc
  End Function

  ''' <summary>
  ''' Provides a way to setup the current tolerance
  ''' settings for components to use during their
  ''' initialization when running on Rhino headless
  ''' </summary>
  ''' <returns>Angle tolerance value</returns>
  Public Shared Function DocumentAngleTolerance() As Double
    Dim rc As Double = _angleToleranceDegrees
    Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
    If Not doc Is Nothing Then
      rc = doc.ModelAngleToleranceDegrees
    End If
    Return rc
  End Function

  ''' <summary>
  ''' Provides a way to setup the current unit system
  ''' settings for components to use during their
  ''' initialization when running on Rhino headless
  ''' </summary>
  ''' <returns>unit system name</returns>
  Public Shared Function DocumentUnits() As String
    Dim rc As String = _modelUnits
    Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
    If Not doc Is Nothing Then
      rc = doc.ModelUnitSystem.ToString()
    End If
    Return rc
  End Function

  ''' <summary>
  ''' This method allows you to initialise document properites
  ''' for Rhino headless environments.  Do not call this on
  ''' an interactive application
  ''' </summary>
  ''' <param name="absoluteTolerance">document tolerance value</param>
  ''' <param name="angleToleranceDegrees">document tolerance value</param>
  Public Shared Sub SetDefaultTolerances(ByVal absoluteTolerance As Double, ByVal angleToleranceDegrees As Double)
    ' These values are returned only when no document is active. An open document's own settings
    ' still take precedence.
    _absoluteTolerance = absoluteTolerance
    _angleToleranceDegrees = angleToleranceDegrees
  End Sub

  Public Shared Sub SetDefaultUnits(ByVal modelUnits As String)
    _modelUnits = modelUnits
  End Sub
#End Region

#Region "char"
  ''' <summary>
  ''' Mimics the C# Ternary operator (a ? b : c) as an inline If in VB.NET.
  ''' </summary>
  ''' <typeparam name="T">Data type of the return variable.</typeparam>
  ''' <param name="condition">Condition for acceptance.</param>
  ''' <param name="A">Value to return if condition is satisfied.</param>
  ''' <param name="B">Value to return if condition is not satisfied.</param>
  ''' <returns>A if condition is true, otherwise B.</returns>
  <Obsolete("Ternary conditionals are now part of the standard C# and VB language spec. Consider using those instead.")> _
  Public Shared Function TernaryIf(Of T)(ByVal condition As Boolean, ByVal A As T, ByVal B As T) As T
    If condition Then
      Return A
    Else
      Return B
    End If
  End Function
#End Region

#Region "reflection API help"
  ''' <summary>
  ''' Uses the VB Like operator, so the pattern follows VB wildcard rules (?, *, #, [list]), not
  ''' regular expressions.
  ''' </summary>
  Public Shared Function LikeOperator(ByVal text As String, ByVal pattern As String) As Boolean
    Return text Like pattern
  End Function

  ''' <summary>
  ''' Invokes a method on an object.  This can be a general object, or even a COM object.
  ''' </summary>
  ''' <param name="target">Instance to use for the reflection call</param>
  ''' <param name="method">Method signature to call</param>
  ''' <returns>Return value from the method call</returns>
  Public Shared Function InvokeMethod(ByVal target As Object, ByVal method As String) As Object
    If target Is Nothing Then Throw New ArgumentNullException("target")
    If method Is Nothing Then Throw New ArgumentNullException("method")
    ' An empty name is rejected the same way as a null one.
    If method.Length = 0 Then Throw New ArgumentNullException("method")
    ' CallByName binds late through the VB runtime, so the member is resolved by name when the
    ' call is made.
    Return Microsoft.VisualBasic.CallByName(target, method, CallType.Method, Nothing)
  End Function

  ''' <summary>
  ''' Invokes a method on an object.  This can be a general object, or even a COM object.
  ''' </summary>
  ''' <param name="target">Instance to use for the reflection call</param>
  ''' <param name="method">Method signature to call</param>
  ''' <param name="params">Method parameters</param>
  ''' <returns>Return value from the method call</returns>
  Public Shared Function InvokeMethod(ByVal target As Object, ByVal method As String, ByVal ParamArray params() As Object) As Object
    If target Is Nothing Then Throw New ArgumentNullException("target")
    If method Is Nothing Then Throw New ArgumentNullException("method")
    If method.Length = 0 Then Throw New ArgumentNullException("method")
    Return Microsoft.VisualBasic.CallByName(target, method, CallType.Method, params)
  End Function

  ''' <summary>
  ''' Invokes a method on an object.  This can be a general object, or even a COM object.
  ''' </summary>
  ''' <param name="target">Instance to use for the reflection call</param>
  ''' <param name="method">Method signature to call</param>
  ''' <returns>Return value from the method call</returns>
  Public Shared Function InvokeMethodSafe(ByVal target As Object, ByVal method As String) As Object
    ' The Safe variants turn bad input and any exception into Nothing. Callers cannot tell a
    ' failure from a method that returns Nothing.
    If target Is Nothing Then Return Nothing
    If method Is Nothing Then Return Nothing
    If method.Length = 0 Then Return Nothing

    Try
      Return Microsoft.VisualBasic.CallByName(target, method, CallType.Method, Nothing)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Invokes a method on an object.  This can be a general object, or even a COM object.
  ''' </summary>
  ''' <param name="target">Instance to use for the reflection call</param>
  ''' <param name="method">Method signature to call</param>
  ''' <param name="params">Method parameters</param>
  ''' <returns>Return value from the method call</returns>
  Public Shared Function InvokeMethodSafe(ByVal target As Object, ByVal method As String, ByVal ParamArray params() As Object) As Object
    If target Is Nothing Then Return Nothing
    If method Is Nothing Then Return Nothing
    If method.Length = 0 Then Return Nothing

    Try
      Return Microsoft.VisualBasic.CallByName(target, method, CallType.Method, params)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Invokes a method and returns the value of a property.
  ''' This can be a general object, or even a COM object.
  ''' </summary>
  ''' <param name="target">Instance to use for the reflection call</param>
  ''' <param name="property">Property name to call</param>
  ''' <returns>Return value from the method call</returns>
  Public Shared Function InvokeGetter(ByVal target As Object, ByVal [property] As String) As Object
    If target Is Nothing Then Throw New ArgumentNullException("target")
    If [property] Is Nothing Then Throw New ArgumentNullException("property")
    If [property].Length = 0 Then Throw New ArgumentNullException("property")
    Return Microsoft.VisualBasic.CallByName(target, [property], CallType.Get, Nothing)
  End Function

  ''' <summary>
  ''' Invokes a method and returns the value of a property.
  ''' This can be a general object, or even a COM object.
  ''' </summary>
  ''' <param name="target">Instance to use for the reflection call</param>
  ''' <param name="property">Property name to call</param>
  ''' <returns>Return value from the method call</returns>
  Public Shared Function InvokeGetterSafe(ByVal target As Object, ByVal [property] As String) As Object
    If target Is Nothing Then Return Nothing
    If [property] Is Nothing Then Return Nothing
    If [property].Length = 0 Then Return Nothing

    Try
      Return Microsoft.VisualBasic.CallByName(target, [property], CallType.Get, Nothing)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Invokes a method  and sets the value of a property.
  ''' This can be a general object, or even a COM object.
  ''' </summary>
  ''' <param name="target">Instance to use for the reflection call</param>
  ''' <param name="property">Property name to call</param>
  ''' <param name="value">Value to assign</param>
  Public Shared Sub InvokeSetter(ByVal target As Object, ByVal [property] As String, ByVal value As Object)
    If target Is Nothing Then Throw New ArgumentNullException("target")
    If [property] Is Nothing Then Throw New ArgumentNullException("property")
    If [property].Length = 0 Then Throw New ArgumentNullException("property")
    Microsoft.VisualBasic.CallByName(target, [property], CallType.Set, value)
  End Sub

  ''' <summary>
  ''' Invokes a method  and sets the value of a property.
  ''' This can be a general object, or even a COM object.
  ''' </summary>
  ''' <param name="target">Instance to use for the reflection call</param>
  ''' <param name="property">Property name to call</param>
  ''' <param name="value">Value to assign</param>
  Public Shared Sub InvokeSetterSafe(ByVal target As Object, ByVal [property] As String, ByVal value As Object)
    If target Is Nothing Then Exit Sub
    If [property] Is Nothing Then Exit Sub
    If [property].Length = 0 Then Exit Sub
    Try
      ' Looks for a public set_ accessor first, so a property with no public setter is skipped
      ' without an exception. The match ignores case.
      Dim infos As MethodInfo() = target.[GetType]().GetMethods()
      Dim writeable As Boolean = False

      For Each info As MethodInfo In infos
        If (info.Name.Equals("set_" + [property], StringComparison.OrdinalIgnoreCase)) Then
          writeable = True
          Exit For
        End If
      Next

      If (writeable = True) Then
        Microsoft.VisualBasic.CallByName(target, [property], CallType.Set, value)
      End If
    Catch ex As Exception
      ' Failures go to the Rhino command line and are not rethrown.
      Rhino.RhinoApp.WriteLine(ex.Message)
    End Try
  End Sub
#End Region

#Region "downloads"
  Public Shared Sub InvokeDownloader(ByVal sourceUri As String, ByVal targetUri As String, ByVal silent As Boolean)
    If String.IsNullOrWhiteSpace(sourceUri) Then Throw New ArgumentNullException("sourceUri must be a valid online identifier")
    If String.IsNullOrWhiteSpace(targetUri) Then Throw New ArgumentNullException("targetUri must be a valid local identifier")

    Try
      Dim downloader = Folders.DownloaderApplication
      If downloader Is Nothing Then Exit Sub
      ' Each URI is wrapped in quotes on the command line, and a quote inside a URI would end its
      ' argument early. For example, silent mode builds: Silent "src" "dst".
      If sourceUri.Contains("""") OrElse targetUri.Contains("""") Then Exit Sub

      Dim mode As String = String.Empty
      ' The trailing space separates the mode word from the first quoted argument.
      If silent Then mode = "Silent "

      Dim args As String = String.Format("{0}""{1}"" ""{2}""", mode, sourceUri, targetUri)
      Dim info As New ProcessStartInfo(downloader, args) With {.UseShellExecute = True}
      If (silent) Then
        ' The window is hidden only in silent mode.
        info.WindowStyle = ProcessWindowStyle.Hidden
      End If
      Process.Start(info)
    Catch ex As Exception
    End Try
  End Sub
#End Region

#Region "Fix Newlines"
  Public Shared Function FixNewlines(ByVal text As String) As String
    Return FixNewlines(text, Environment.NewLine)
  End Function

  Public Shared Function FixNewlines(ByVal text As String, ByVal newLinePattern As String) As String
    ' Text is normalised in three steps, and the order matters. CrLf must collapse to Cr before Lf
    ' is replaced, or each CrLf would become two line breaks. Example: "a\r\nb\nc" becomes
    ' "a\rb\rc", then every Cr becomes newLinePattern. A null text throws here.
    If text.Contains(ControlChars.Cr) OrElse text.Contains(ControlChars.Lf) Then
      text = text.Replace(ControlChars.CrLf, ControlChars.Cr)
      text = text.Replace(ControlChars.Lf, ControlChars.Cr)
      text = text.Replace(ControlChars.Cr, newLinePattern)
    End If
    Return text
  End Function
#End Region
End Class
End Namespace
