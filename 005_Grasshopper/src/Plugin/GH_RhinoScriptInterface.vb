' Exposes a COM-visible set of script entry points that drive the Grasshopper editor, its solver,
' the open document and its objects, all through the shared Instances.DocumentEditor and the
' Shared GH_Document.EnableSolutions switch. Object calls find a parameter or bake-aware object by
' Guid text and, where allowed, fall back to an exact nickname match, then change it through the
' SDK or by reflection. RunInCommandContext runs a definition as a Rhino command: a guard
' structure saves and restores document state around one undo record, contextual parameters are
' filled in order of canvas Y position, and components with contextual-output methods are baked by
' reflection and may delete referenced inputs. Failures are reported as False, DBNull.Value or a
' Result code instead of being thrown.
Imports System.Text

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Commands
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports System.Reflection

Namespace Grasshopper.Plugin

    ''' <summary>
    ''' This class can be used to interact with Grasshopper from a script.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Class GH_RhinoScriptInterface

#Region "editor issues"

    ''' <summary>
    ''' True once the editor object exists, even while it is hidden; IsEditorVisible tells the two
    ''' states apart.
    ''' </summary>
    Public Function IsEditorLoaded() As Boolean
      Return Instances.DocumentEditor IsNot Nothing
    End Function

    Public Function IsEditorVisible() As Boolean
      ' The Nothing check is needed because the editor is created lazily; reading Visible on
      ' Nothing would throw.
      If Instances.DocumentEditor Is Nothing Then Return False Else Return Instances.DocumentEditor.Visible
    End Function

    Public Sub LoadEditor()
      ' LoadEditor and ShowEditor differ only in the first argument they pass to
      ' Commands.ShowGrasshopperEditor.
      Commands.ShowGrasshopperEditor(False, False)
    End Sub

    Public Sub ShowEditor()
      Commands.ShowGrasshopperEditor(True, False)
    End Sub

    Public Sub HideEditor()
      Commands.HideGrasshopperEditor()
    End Sub

    Public Sub EnableBanner()
      ' AutoShowBanner is shared state on Instances, not a per-call option.
      Instances.AutoShowBanner = True
    End Sub

    Public Sub DisableBanner()
      Instances.AutoShowBanner = False
    End Sub

#End Region

#Region "solver issues"

    Public Function IsSolverEnabled() As Boolean
      ' EnableSolutions is Shared on GH_Document, so enabling or disabling applies to every
      ' document, not just the one on the canvas.
      Return GH_Document.EnableSolutions
    End Function

    Public Sub EnableSolver()
      GH_Document.EnableSolutions = True
    End Sub

    Public Sub DisableSolver()
      GH_Document.EnableSolutions = False
    End Sub

    ''' <summary>
    ''' Forces one solution of the canvas document even when the solver is disabled, by turning the
    ''' global switch on for the call and putting the old value back; with no editor or no document
    ''' it does nothing.
    ''' </summary>
    Public Sub RunSolver(expireAllObjects As Boolean)
      If (Instances.DocumentEditor IsNot Nothing) Then
        Dim doc As GH_Document = Instances.DocumentEditor.Canvas.Document
        If doc IsNot Nothing Then
          Dim enabled As Boolean = GH_Document.EnableSolutions
          GH_Document.EnableSolutions = True
          doc.NewSolution(expireAllObjects)
          GH_Document.EnableSolutions = enabled
        End If
      End If
    End Sub

#End Region

#Region "script_api issues"

    Public Function OpenDocument(ByVal filename As String) As Boolean
      ' OpenDocument is the only call in this group that loads the editor itself; the others
      ' return False when it has not been loaded.
      LoadEditor()

      If Instances.DocumentEditor Is Nothing Then Return False

      Return Instances.DocumentEditor.ScriptAccess_OpenDocument(filename)
    End Function

    Public Function CloseDocument() As Boolean
      If Instances.DocumentEditor Is Nothing Then Return False
      Return Instances.DocumentEditor.ScriptAccess_CloseDocument()
    End Function

    Public Function CloseAllDocuments() As Boolean
      If Instances.DocumentEditor Is Nothing Then Return False
      Return Instances.DocumentEditor.ScriptAccess_CloseAllDocuments()
    End Function

    Public Function SaveDocument() As Boolean
      If Instances.DocumentEditor Is Nothing Then Return False
      Return Instances.DocumentEditor.ScriptAccess_SaveDocument()
    End Function

    Public Function SaveDocumentAs(ByVal filename As String) As Boolean
      If Instances.DocumentEditor Is Nothing Then Return False
      Return Instances.DocumentEditor.ScriptAccess_SaveDocumentAs(filename)
    End Function

#End Region

#Region "object issues"

    ''' <summary>
    ''' parameterID may be a Guid string or a parameter nickname; data may be a single value or a
    ''' collection, and it replaces whatever persistent data the parameter held.
    ''' </summary>
    Public Function AssignDataToParameter(ByVal parameterID As String, ByVal data As Object) As Boolean
      If Instances.DocumentEditor Is Nothing Then Return False

      Dim doc As GH_Document = Instances.DocumentEditor.Canvas.Document
      If doc Is Nothing Then Return False

      Dim dataList As New List(Of Object)
      ' Collections are flattened one level so each element becomes its own persistent item, e.g.
      ' an array of three numbers gives three entries, while a single value gives a one-item list.
      If GH_Format.TreatAsCollection(data) Then
        For Each element As Object In CType(data, IEnumerable)
          dataList.Add(element)
        Next
      Else
        dataList.Add(data)
      End If

      Dim para As IGH_Param = Nothing
      Try
        ' A malformed Guid string throws here; the exception is swallowed so that the nickname
        ' search below can run instead.
        Dim parameterGuid As New Guid(parameterID)
        para = doc.FindParameter(parameterGuid)
      Catch ex As Exception

      End Try

      If para Is Nothing Then
        ' The nickname match is exact and case-sensitive, and when several parameters share a
        ' nickname the first one in doc.Objects order wins.
        For Each obj As IGH_DocumentObject In doc.Objects
          If TypeOf obj Is IGH_Param Then
            If obj.NickName.Equals(parameterID) Then
              para = CType(obj, IGH_Param)
              Exit For
            End If
          End If
        Next
      End If

      If para IsNot Nothing Then
        ' Both methods are called by name through reflection, so any parameter type with these
        ' public methods works and a type lacking either yields False. Clearing first makes the
        ' new data replace rather than append; if clearing succeeds but adding fails, the
        ' parameter is left empty.
        If Not InvokeMethod(para, "Script_ClearPersistentData", Nothing) Then
          Return False
        End If
        If Not InvokeMethod(para, "Script_AddPersistentData", New Object() {dataList}) Then
          Return False
        End If
        Return True
      End If

      Return False
    End Function

    Public Function SetSliderValue(ByVal sliderID As String, ByVal value As Double) As Boolean
      If Instances.DocumentEditor Is Nothing Then Return False

      Dim doc As GH_Document = Instances.DocumentEditor.Canvas.Document
      If doc Is Nothing Then Return False

      Dim param As IGH_Param = Nothing
      Try
        ' Unlike AssignDataToParameter, slider lookup accepts only Guid text; a nickname or
        ' malformed string returns False.
        Dim guid As New Guid(sliderID)
        param = doc.FindParameter(guid)
      Catch ex As Exception
        Return False
      End Try
      If param Is Nothing Then Return False

      Dim slider As GH_NumberSlider = TryCast(param, GH_NumberSlider)
      If slider Is Nothing Then Return False

      Dim smin As Decimal = slider.Slider.Minimum
      Dim smax As Decimal = slider.Slider.Maximum
      ' Convert.ToDecimal throws OverflowException for NaN, infinity or values beyond the Decimal
      ' range, and this line is outside the Try, so such a value reaches the caller as an
      ' exception.
      Dim sval As Decimal = Convert.ToDecimal(value)

      ' The value is clamped to the slider's existing range, e.g. with range 0 to 10 an input of
      ' 12.5 becomes 10 and -3 becomes 0.
      If sval < smin Then sval = smin
      If sval > smax Then sval = smax

      ' Returning early when the clamped value already equals the current one avoids expiring the
      ' solution for no change.
      If sval = slider.Slider.Value Then Return True

      ' Events are switched off during the assignment so the slider does not react on its own; the
      ' single ExpireSolution call below is what marks the slider's solution as expired.
      slider.Slider.RaiseEvents = False
      slider.Slider.Value = sval
      slider.Slider.RaiseEvents = True

      slider.ExpireSolution(False)
      Return True
    End Function

    Public Function SetSliderRangeAndValue(ByVal sliderID As String, ByVal value As Double, ByVal minimum As Double, ByVal maximum As Double) As Boolean
      If Instances.DocumentEditor Is Nothing Then Return False

      Dim doc As GH_Document = Instances.DocumentEditor.Canvas.Document
      If doc Is Nothing Then Return False

      Dim param As IGH_Param = Nothing
      Try
        Dim guid As New Guid(sliderID)
        param = doc.FindParameter(guid)
      Catch ex As Exception
        Return False
      End Try
      If param Is Nothing Then Return False

      Dim slider As GH_NumberSlider = TryCast(param, GH_NumberSlider)
      If slider Is Nothing Then Return False

      ' Min and Max order the bounds, so swapped arguments still give a valid range: minimum 10
      ' and maximum 2 become range 2 to 10, and a value of 15 then clamps to 10.
      Dim smin As Decimal = Math.Min(Convert.ToDecimal(minimum), Convert.ToDecimal(maximum))
      Dim smax As Decimal = Math.Max(Convert.ToDecimal(minimum), Convert.ToDecimal(maximum))
      Dim sval As Decimal = Convert.ToDecimal(value)

      If sval < smin Then sval = smin
      If sval > smax Then sval = smax

      ' Range and value are set together with events off so no mixed state such as new range with
      ' old value is raised; there is no equality shortcut here, so the solution is always
      ' expired.
      slider.Slider.RaiseEvents = False
      slider.Slider.Minimum = smin
      slider.Slider.Maximum = smax
      slider.Slider.Value = sval
      slider.Slider.RaiseEvents = True

      slider.ExpireSolution(False)
      Return True
    End Function

    ''' <summary>
    ''' Every failure path returns DBNull.Value; success returns the ids of the newly baked Rhino
    ''' objects as a Guid array, which is empty if the object baked nothing.
    ''' </summary>
    Public Function BakeDataInObject(ByVal objectID As String) As Object
      If Instances.DocumentEditor Is Nothing Then Return DBNull.Value

      Dim doc As GH_Document = Instances.DocumentEditor.Canvas.Document
      If doc Is Nothing Then Return DBNull.Value

      Dim bakeable As IGH_BakeAwareObject = Nothing
      Try
        Dim foundObjectGuid As Guid = New Guid(objectID)

        Dim foundObject As IGH_DocumentObject = doc.FindObject(foundObjectGuid, False)
        If foundObject IsNot Nothing AndAlso TypeOf foundObject Is IGH_BakeAwareObject Then
          bakeable = DirectCast(foundObject, IGH_BakeAwareObject)
        End If
      Catch ex As Exception

      End Try

      If bakeable Is Nothing Then
        ' Same fallback as for parameters: the first bake-aware object whose nickname equals
        ' objectID exactly.
        For Each obj As IGH_DocumentObject In doc.Objects
          If TypeOf obj Is IGH_BakeAwareObject Then
            If obj.NickName.Equals(objectID) Then
              bakeable = CType(obj, IGH_BakeAwareObject)
              Exit For
            End If
          End If
        Next
      End If

      If bakeable IsNot Nothing Then
        Dim ids As New List(Of Guid)

        ' BakeGeometry adds to the active Rhino document and appends the id of each object it
        ' creates to ids.
        bakeable.BakeGeometry(Instances.ActiveRhinoDoc, ids)

        Return ids.ToArray()
      End If

      Return DBNull.Value
    End Function

    ''' <summary>
    ''' Reflection helper that turns any failure, whether a missing method, mismatched arguments or
    ''' an exception thrown inside the method, into False.
    ''' </summary>
    Private Function InvokeMethod(ByVal target As Object, ByVal methodName As String, ByVal arguments() As Object) As Boolean
      Try
        target.GetType.InvokeMember(methodName, BindingFlags.InvokeMethod, Nothing, target, arguments)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

#End Region

#Region "about stuff"

    Public Function LoadedPluginNames() As String()
      Dim names As List(Of String) = New List(Of String)

      ' Core libraries are skipped and each remaining one is listed as name and version, e.g. a
      ' library named Tools at version 1.0 gives "Tools (1.0)".
      For Each pi As GH_AssemblyInfo In Instances.ComponentServer.Libraries
        If Not pi.IsCoreLibrary Then
          names.Add(pi.Name + " (" + pi.Version + ")")
        End If
      Next

      Return names.ToArray
    End Function

    Public Function LoadedPluginGuids() As Guid()
      Dim ids As New List(Of Guid)
      ' Uses the same filter as LoadedPluginNames, so index i in both arrays refers to the same
      ' library while Libraries stays unchanged between the calls.
      For Each pi As GH_AssemblyInfo In Instances.ComponentServer.Libraries
        If Not pi.IsCoreLibrary Then
          ids.Add(pi.Id)
        End If
      Next
      Return ids.ToArray
    End Function

    Public Sub RunHeadless()
      Instances.RunHeadless()
    End Sub

#End Region

#Region "run as Command"

    ''' <summary>
    ''' Differs from RunInCommandContext only in turning ghDoc.Enabled on first; the guard then
    ''' records True as the value to restore, so the document stays enabled afterwards.
    ''' </summary>
    <Obsolete("Please use RunInCommandContext")>
    Public Function RunAsCommand(ByVal ghDoc As GH_Document, ByVal command As Command, ByVal rhinoDoc As RhinoDoc, ByVal mode As RunMode) As Rhino.Commands.Result

      'Always force on
      ghDoc.Enabled = True

      Return RunInCommandContext(ghDoc, command, rhinoDoc, mode)

    End Function

    Public Function RunInCommandContext(ByVal ghDoc As GH_Document, ByVal command As Command, ByVal rhinoDoc As RhinoDoc, ByVal mode As RunMode) As Rhino.Commands.Result

      ' Refuses to run against a Rhino document other than the one the definition is bound to; a
      ' definition bound to none is accepted.
      If ghDoc.RhinoDocument IsNot Nothing AndAlso Not ghDoc.RhinoDocument.Equals(rhinoDoc) Then Return Rhino.Commands.Result.Failure

      ' The Using block guarantees the guard's Dispose restores Enabled, the command field and
      ' IsModified and closes the undo record even on a Cancel return or an exception.
      Using guard = New RunInCommandContextGuard(ghDoc, command, mode)
        Try
          ' A full solution with every object expired is computed before any contextual input is
          ' assigned.
          ghDoc.NewSolution(True)

          'Preview Redraw
          ghDoc.RedrawPreviews(False)

          ' SolveContextuals returns False as soon as one contextual parameter's
          ' AutoAssignContextualData returns False; that maps to Cancel and skips baking.
          If Not SolveContextuals(ghDoc, rhinoDoc, mode) Then Return Rhino.Commands.Result.Cancel

          ' BakeContextuals returns True when any component exposed contextual geometry or text
          ' methods, and only then are previews redrawn a second time.
          If BakeContextuals(ghDoc, rhinoDoc, mode) Then
            ghDoc.RedrawPreviews(True)
          End If

          Return Rhino.Commands.Result.Success

        Catch ex As Exception

          ' Exceptions are reported through HostUtils and converted into Failure rather than
          ' rethrown.
          Rhino.Runtime.HostUtils.ExceptionReport(ex)

          Return Rhino.Commands.Result.Failure

        Finally

          'Clean up contextual data, if any remains
          For Each contextual As IGH_ContextualParameter In DocumentContextuals(ghDoc)
            ' The Finally runs on every path; only parameters that also implement
            ' IGH_ContextualParameter2 can have their data cleared, so others keep whatever was
            ' assigned.
            Dim contextual2 = TryCast(contextual, IGH_ContextualParameter2)
            If contextual2 IsNot Nothing Then
              contextual2.ClearContextualData()
            End If
          Next

        End Try
      End Using
    End Function

    ''' <summary>
    ''' Walks the contextual parameters in DocumentContextuals order, letting each take its data
    ''' from one shared context and re-solving after each change; preview is forced on for the loop
    ''' and the earlier setting restored in Finally.
    ''' </summary>
    Private Shared Function SolveContextuals(ByVal document As GH_Document, ByVal rhDoc As RhinoDoc, ByVal mode As RunMode) As Boolean
      Dim previewing As Boolean = document.ForcePreviewEnabled()
      Try
        document.ForcePreview(True)

        ' SolveIndex on this shared context tells each parameter its position and lets it redirect
        ' the loop.
        Dim context As GH_ParameterContext = New GH_ParameterContext("GrasshopperPlayer", rhDoc, mode)

        Dim contextuals As List(Of IGH_ContextualParameter) = DocumentContextuals(document)
        For i As Integer = 0 To contextuals.Count - 1
          Dim contextual As IGH_ContextualParameter = contextuals(i)

          context.SolveIndex = i
          If contextual.AutoAssignContextualData(context) Then
            'Data changed
            document.NewSolution(False)

            ' A parameter may move SolveIndex to jump; setting i to that index minus one makes the
            ' Next increment land exactly on it. E.g. at i = 3 a parameter sets SolveIndex to 1, i
            ' becomes 0, and Next makes it 1, so parameter 1 is solved again. A negative or
            ' unchanged index keeps normal order.
            If context.SolveIndex <> i AndAlso context.SolveIndex >= 0 Then
              i = context.SolveIndex - 1
            End If

          Else
            'No change.
            Return False
          End If

        Next
        Return True
      Finally
        document.ForcePreview(previewing)
      End Try
    End Function

    Private Shared Function BakeContextuals(ByRef document As GH_Document, ByRef doc As RhinoDoc, ByVal mode As RunMode) As Boolean
      Dim hasBakeableComp As Boolean = False
      ' Re-solves without expiring everything so the contextual outputs read below reflect the
      ' assigned inputs.
      document.NewSolution(False)

      Dim enabledObjs As List(Of IGH_DocumentObject) = document.EnabledObjects()

      'Do the baking
      Dim prevBakeDoc As GH_Document = Commands.BakeDocument
      ' Commands.BakeDocument points at this document only while baking and is restored in
      ' Finally, even if a component throws.
      Commands.BakeDocument = document
      Try
        For i As Integer = 0 To enabledObjs.Count - 1
          ' Components are recognised by reflection: a type needs both a method named
          ' IsContextBaker, whose result is never read, and GetContextualGeometry.
          If enabledObjs(i).GetType().GetMethod("IsContextBaker") Is Nothing Then Continue For

          Dim method As System.Reflection.MethodInfo = enabledObjs(i).GetType().GetMethod("GetContextualGeometry")

          If method Is Nothing Then Continue For

          hasBakeableComp = True
          Dim data As Object = method.Invoke(enabledObjs(i), Nothing)

          'Return a list of IGH_Goo objects.
          Dim iter = TryCast(data, IEnumerable(Of IGH_Goo))
          ' The result is turned into an array; data that is not an IEnumerable(Of IGH_Goo) is
          ' skipped but the component still counts toward hasBakeableComp.
          Dim list = If(iter Is Nothing, Nothing, iter.ToArray)

          If list IsNot Nothing Then


            'Do the baking in the method shown here
            For Each goo As IGH_Goo In list
              ' Goo that can bake itself does so with Nothing attributes; other goo is converted
              ' to plain geometry and added only if valid, otherwise it is dropped without notice.
              Dim bake = TryCast(goo, IGH_BakeAwareData)
              If bake IsNot Nothing Then
                Dim att As ObjectAttributes = Nothing
                Dim guid As Guid
                bake.BakeGeometry(doc, att, guid)
              Else
                Dim geo As GeometryBase = GH_Convert.ToGeometryBase(goo)
                If geo IsNot Nothing AndAlso geo.IsValid Then
                  doc.Objects.Add(geo)
                End If
              End If
            Next
          End If

        Next

      Finally
        Commands.BakeDocument = prevBakeDoc
      End Try

      Dim multilineString As New StringBuilder()

      ' A second pass gathers text from every enabled object with GetContextualMultilineString,
      ' joined in EnabledObjects order with no separator.
      For i As Integer = 0 To enabledObjs.Count - 1
        Dim method As System.Reflection.MethodInfo = enabledObjs(i).GetType().GetMethod("GetContextualMultilineString")

        If method Is Nothing Then Continue For

        Dim result As Object = method.Invoke(enabledObjs(i), Nothing)
        If result IsNot Nothing Then multilineString.Append(result.ToString())

        hasBakeableComp = True
      Next

      If multilineString.Length > 0 Then
        ' Interactive runs show a dialog titled with the document name minus any asterisk, e.g.
        ' "Results of 'Box*'" becomes "Results of 'Box'"; scripted runs write to the command line;
        ' any other mode discards the text.
        Select Case mode
          Case RunMode.Interactive
            Rhino.UI.Dialogs.ShowTextDialog(multilineString.ToString(), String.Format("Results of '{0}'", document.DisplayName).Replace("*", String.Empty))
            Exit Select
          Case RunMode.Scripted
            Rhino.RhinoApp.Write(multilineString.ToString())
            Exit Select
        End Select
      End If

      'Remove Geometries that are set as Delete Inputs
      DeleteRefInputs(enabledObjs, doc, mode)

      Return hasBakeableComp
    End Function

    ''' <summary>
    ''' For each component whose GetDeleteInputValue returns True, deletes the Rhino objects
    ''' referenced by its contextual geometry; only items with IsReferencedGeometry set and a
    ''' non-empty ReferenceID count, and Distinct removes repeated ids.
    ''' </summary>
    Private Shared Function DeleteRefInputs(ByRef components As List(Of IGH_DocumentObject), ByRef doc As RhinoDoc, mode As RunMode) As Boolean
      Dim hasRemovedGeo As Boolean = False

      For i As Integer = 0 To components.Count - 1
        Dim method As System.Reflection.MethodInfo = components(i).GetType().GetMethod("GetDeleteInputValue")
        If method Is Nothing Then Continue For

        Dim deleteValue As Boolean = CType(method.Invoke(components(i), Nothing), Boolean)

        If deleteValue Then

          Dim geoMethod As System.Reflection.MethodInfo = components(i).GetType().GetMethod("GetContextualGeometry")
          If geoMethod Is Nothing Then Continue For

          Dim geoData = TryCast(geoMethod.Invoke(components(i), Nothing), IEnumerable(Of IGH_GeometricGoo))
          If geoData Is Nothing Then Continue For

          Dim refIDs As IEnumerable(Of Guid) = From x In geoData Where x.IsReferencedGeometry AndAlso x.ReferenceID <> Guid.Empty Select x.ReferenceID

          ' The second argument to Delete is True for every mode except Interactive.
          doc.Objects.Delete(refIDs.Distinct(), mode <> Rhino.Commands.RunMode.Interactive)
          ' The flag is set once deleteValue is True, whether or not any referenced id was found.
          hasRemovedGeo = True
        End If
      Next
      Return hasRemovedGeo
    End Function

    ''' <summary>
    ''' Bakes according to each component's GetBakeMode value: 0 adds geometry as BakeContextuals
    ''' does, 1 swaps existing objects pairwise for the GetContextualGeometry results; it solves in
    ''' CommandLine mode and deletes no reference inputs.
    ''' </summary>
    Private Shared Function BakeContextuals_OBSOLETE(ByVal document As GH_Document, ByVal doc As RhinoDoc, ByVal mode As RunMode) As Boolean
      Dim hasBakeableComp As Boolean = False
      document.NewSolution(False, GH_SolutionMode.CommandLine)

      Dim enabledObjs As List(Of IGH_DocumentObject) = document.EnabledObjects()

      'Do the baking
      Dim prevBakeDoc As GH_Document = Commands.BakeDocument
      Commands.BakeDocument = document
      Try
        For i As Integer = 0 To enabledObjs.Count - 1
          Dim method As System.Reflection.MethodInfo = enabledObjs(i).GetType().GetMethod("GetContextualGeometry")

          If method Is Nothing Then Continue For

          ' The flag is set before the GetBakeMode check, so a component lacking GetBakeMode still
          ' makes the function return True.
          hasBakeableComp = True
          Dim method_bakemode = enabledObjs(i).GetType().GetMethod("GetBakeMode")

          If method_bakemode Is Nothing Then Continue For

          Dim data_bakemode = CInt(method_bakemode.Invoke(enabledObjs(i), Nothing))

          Dim dataList = TryCast(method.Invoke(enabledObjs(i), Nothing), IEnumerable(Of IGH_Goo))


          If dataList Is Nothing Then Continue For

          If data_bakemode = 0 Then
            'If set to add new, do the baking in the method shown here
            For Each data As IGH_Goo In dataList
              Dim bake = TryCast(data, IGH_BakeAwareData)
              If bake IsNot Nothing Then
                Dim att As ObjectAttributes = Nothing
                Dim guid As Guid
                bake.BakeGeometry(doc, att, guid)
              Else
                Dim r As GeometryBase = GH_Convert.ToGeometryBase(data)
                If r IsNot Nothing AndAlso r.IsValid Then
                  doc.Objects.Add(r)
                End If
              End If
            Next
          ElseIf data_bakemode = 1 Then
            Dim method_replace = enabledObjs(i).GetType().GetMethod("GetReplacementGeometry")

            If method_replace Is Nothing Then Continue For

            Dim dataListReplace = TryCast(method_replace.Invoke(enabledObjs(i), Nothing), IEnumerable(Of IGH_Goo))
            Dim limit As Integer = dataList.Count()

            ' Mismatched counts return False at once; the Finally still restores BakeDocument.
            If limit <> dataListReplace.Count() Then
              Return False
            End If

            For j As Integer = 0 To limit
              'get rhino object and replace
              Dim new_data As IGH_Goo = dataList(j)
              Dim repl As IGH_Goo = dataListReplace(j)
              Dim r_new As GeometryBase = GH_Convert.ToGeometryBase(new_data)
              Dim r_old As GeometryBase = GH_Convert.ToGeometryBase(repl)
              Dim old_guid As Guid
              ' The id of the object to be replaced is read from the replacement goo.
              GH_Convert.ToGUID(repl, old_guid, GH_Conversion.Both)

              Dim bake = TryCast(new_data, IGH_BakeAwareData)
              If bake IsNot Nothing Then
                Dim atr As ObjectAttributes = Nothing
                Dim gu As Guid
                ' The new geometry is first baked or added to obtain a temporary object gu, then
                ' the old object's geometry is replaced by r_new and the temporary copy deleted,
                ' so the net effect is the old object taking the new shape.
                If bake.BakeGeometry(doc, atr, gu) Then
                  If doc.Objects.Replace(old_guid, r_new, False) Then
                    doc.Objects.Delete(gu, True)
                  End If
                End If
              Else
                If r_new IsNot Nothing AndAlso r_new.IsValid Then
                  Dim gu As Guid = doc.Objects.Add(r_new)
                  If doc.Objects.Replace(old_guid, r_new, False) Then
                    doc.Objects.Delete(gu, True)
                  End If
                End If
              End If

            Next

          End If
        Next

      Finally
        Commands.BakeDocument = prevBakeDoc
      End Try


      Dim multilineString As New StringBuilder()

      For i As Integer = 0 To enabledObjs.Count - 1
        Dim method As System.Reflection.MethodInfo = enabledObjs(i).GetType().GetMethod("GetContextualMultilineString")
        If method Is Nothing Then Continue For

        Dim result As Object = method.Invoke(enabledObjs(i), Nothing)
        If result IsNot Nothing Then multilineString.Append(result.ToString())
        hasBakeableComp = True
      Next

      If multilineString.Length > 0 Then
        Select Case mode
          Case Rhino.Commands.RunMode.Interactive
            Rhino.UI.Dialogs.ShowTextDialog(multilineString.ToString(), String.Format("Results of '{0}'", document.DisplayName).Replace("*", String.Empty))
          Case Rhino.Commands.RunMode.Scripted
            Rhino.RhinoApp.Write(multilineString.ToString())
        End Select
      End If

      Return hasBakeableComp
    End Function

    ''' <summary>
    ''' Collects the enabled contextual parameters and sorts them by ascending pivot Y, e.g. pivots
    ''' at 300, 50 and 120 give the order 50, 120, 300; both solving and the final cleanup follow
    ''' this order.
    ''' </summary>
    Private Shared Function DocumentContextuals(ByVal doc As GH_Document) As List(Of IGH_ContextualParameter)
      doc.EnabledObjects()
      Dim list As List(Of IGH_ContextualParameter) = New List(Of IGH_ContextualParameter)
      Dim contextual As IGH_ContextualParameter = Nothing
      For Each obj As IGH_DocumentObject In doc.EnabledObjects()
        contextual = TryCast(obj, IGH_ContextualParameter)
        If contextual IsNot Nothing Then list.Add(contextual)
      Next
      list.Sort(Function(a, b) DirectCast(a, IGH_DocumentObject).Attributes.Pivot.Y.CompareTo(DirectCast(b, IGH_DocumentObject).Attributes.Pivot.Y))
      Return list
    End Function

    ''' <summary>
    ''' Captures document and Rhino state on construction and puts it back in Dispose; meant to be
    ''' used only through Using so the restore cannot be skipped.
    ''' </summary>
    Private Structure RunInCommandContextGuard
      Implements IDisposable

      Public ReadOnly Document As GH_Document
      Private ReadOnly DocumentWasModified As Boolean
      Private ReadOnly DocumentWasInCommand As Command
      Private ReadOnly DocumentWasEnabled As Boolean
      Private ReadOnly RhinoDocument As RhinoDoc
      Private ReadOnly UndoRecord As UInt32


      Public Sub New(document As GH_Document, command As Command, mode As RunMode)
        Me.Document = document
        Me.RhinoDocument = document.RhinoDocument
        Me.DocumentWasModified = document.IsModified
        Me.DocumentWasInCommand = document.m_in_command
        Me.DocumentWasEnabled = document.Enabled

        document.m_in_command = command
        document.Enabled = True
        ' The undo record is named after the file name without extension, with hyphens turned into
        ' spaces, e.g. "make-box.gh" gives "make box"; a document whose file does not exist uses
        ' "unnamed".
        Dim commandName As String = If(System.IO.File.Exists(document.FilePath), System.IO.Path.GetFileNameWithoutExtension(document.FilePath).Replace("-", " "), "unnamed")
        ' With no Rhino document bound, BeginUndoRecord is not called and UndoRecord stays 0,
        ' matching the null-conditional EndUndoRecord in Dispose.
        Me.UndoRecord = If(RhinoDocument?.BeginUndoRecord(commandName), 0UI)

      End Sub

      ''' <summary>
      ''' Closes the undo record first, then restores Enabled and the command field, and resets
      ''' IsModified last so changes made during the run do not leave the document marked modified.
      ''' </summary>
      Private Sub IDisposable_Dispose() Implements IDisposable.Dispose


        RhinoDocument?.EndUndoRecord(UndoRecord)
        Document.Enabled = DocumentWasEnabled
        Document.m_in_command = DocumentWasInCommand

        'Set the modified state back to the original one
        'in order to prevent document to be dirty from the post-solution changes
        Document.IsModified = DocumentWasModified
        ' Clears any floating-point exception status left by the run.
        Rhino.Runtime.HostUtils.ClearFpuExceptionStatus()
      End Sub

    End Structure

#End Region

  End Class

End Namespace
