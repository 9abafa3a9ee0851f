' Defines the surface parameter, which lets the user reference one or several surfaces from the
' Rhino model and previews stored surfaces as breps. It can also force collected surfaces into a
' unit domain. The Reparameterize menu item toggles m_UnitDomain and expires the solution. While
' the flag is set, OnVolatileDataCollected replaces each surface not already on 0 to 1 in both
' directions with a reparameterized duplicate. Write and Read store the flag, so the choice is
' kept with the document.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms

Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Surface : Inherits GH_PersistentGeometryParam(Of GH_Surface)

#Region " Members "

    ''' <summary>
    ''' Reparameterize flag: toggled from the menu, stored under the key UnitizeStream, and checked
    ''' after each data collection.
    ''' </summary>
    Protected m_UnitDomain As Boolean = False

#End Region

#Region " Construction & Destruction "

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Surface", "Srf", "Represents a list of 3D Surfaces", "Params", "Geometry"), False)
    End Sub

#End Region

#Region " IGH_Param "

    ''' <summary>
    ''' Instantiates a new type of data.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Surface
      Return New GH_Surface
    End Function

#End Region

#Region " Interaction "

    ''' <summary>
    ''' Nothing from the picker means the user cancelled. Any count other than exactly one,
    ''' including zero, is a failure. value is assigned only on success.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Surface) As IRhinoCommand.result
      Dim mySurfaces As List(Of GH_Surface)
      mySurfaces = GH_Surface.GetSurface("Surface object to reference", False, False)
      ' If the command was cancelled by the user
      If (mySurfaces Is Nothing) Then Return IRhinoCommand.result.cancel

      If mySurfaces.Count = 1 Then
        value = mySurfaces(0)
        Return IRhinoCommand.result.success
      Else
        Return IRhinoCommand.result.failure
      End If
    End Function

    ''' <summary>
    ''' Appends all referenced surfaces to value in one call. No selection, an empty selection, a
    ''' null target list or an exception from the picker all end as cancel, and the last two also
    ''' raise an assertion.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByVal value As List(Of GH_Surface)) As IRhinoCommand.result
      Try
        Dim mySurfaces As List(Of GH_Surface)
        ' Differs from the singular call only in its prompt text and its last argument.
        mySurfaces = GH_Surface.GetSurface("Surface objects to reference", False, True)

        If mySurfaces Is Nothing Then Return IRhinoCommand.result.cancel
        If mySurfaces.Count = 0 Then Return IRhinoCommand.result.cancel
        If value Is Nothing Then
          ASSERT(New Guid("{4F4C6AEE-0091-4705-8EB8-FB11521C2B85}"), "Prompt_Plural cannot be called with a null reference.")
          Return IRhinoCommand.result.cancel
        End If
        value.AddRange(mySurfaces)

        Return IRhinoCommand.result.success
      Catch ex As Exception
        ASSERT(New Guid("{EF29560D-AEFC-46d7-86F0-0431F7ED102A}"), "Surface picker threw an exception: " & ex.Message)
        Return IRhinoCommand.result.cancel
      End Try
    End Function

#End Region

#Region " IGH_PreviewObject "

    ''' <summary>
    ''' Wraps the brep of each stored surface in a new OnBrep and puts them all in one brep bucket.
    ''' Null entries and surfaces without a brep are skipped, so the bucket may hold fewer items
    ''' than the data, or none.
    ''' </summary>
    Protected Overrides Function CreatePreviewBucket() As Grasshopper.Display.IGH_ConduitBucket
      Dim myBreps As New List(Of RMA.OpenNURBS.OnBrep)

      For Each srf As GH_Surface In m_VolatileData
        If (srf Is Nothing) Then
          Continue For
        End If
        If (srf.BRep Is Nothing) Then
          Continue For
        End If
        myBreps.Add(New OnBrep(srf.BRep))
      Next

      Return New Grasshopper.Display.GH_BRepBucket(Me, myBreps)
    End Function

    ''' <summary>
    ''' Gets the simple state.
    ''' Surface objects can be successfully previewed on the screen.
    ''' </summary>
    Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
      Get
        Return True
      End Get
    End Property

#End Region

#Region " IGH_Param Properties "

    ''' <summary>
    ''' Output parameters get no Reparameterize item; on inputs the item's checked state mirrors
    ''' m_UnitDomain.
    ''' </summary>
    Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      MyBase.Menu_AppendDerivedItems(iMenu)
      If Me.Kind = GH_ParamKind.output Then Return

      GH_DocumentObject.Menu_AppendSeparator(iMenu)
      GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Reparameterize", AddressOf Menu_ReparameterizeClicked, Nothing, Nothing, True, m_UnitDomain)
    End Sub
    ''' <summary>
    ''' Toggles the flag and expires the solution, so the new setting applies on the next solve.
    ''' </summary>
    Private Sub Menu_ReparameterizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      m_UnitDomain = Not m_UnitDomain

      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Gets the exposure of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    ''' <summary>
    ''' Gets the default parameter icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_SurfaceParameter
      End Get
    End Property

    ''' <summary>
    ''' Gets the native type name of this GH_Goo instance.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Surface"
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim HTML As New GH_HtmlFormatter(Me)

      HTML.Title = "Surface parameter"
      HTML.Description = "Represents a list of Surface geometry. Surface geometry is the common denominator of all surface types in Grasshopper."

      HTML.ContactURI = "author@plugin.example"

      HTML.AddRemark("Surface data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing surface object, this Grasshopper Network becomes dependent to your current Rhino model.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Surface geometry in Grasshopper supports trim curves, which differentiates it from OpenNurbs surfaces. Components that deal with surfaces, are often smart enough to take trims into account as well. If you want to operate on the underlying base surface, you must first untrim it using the Untrim Component.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Surface geometry can have any intrinsic parameter domain, depending on what subtype of surface is represented and the method of creation that was used. However, by enabling the 'Reparameterize' option in Parameter menu, all local surfaces will be forced unit domains in both u and v directions (0.0 ~ 1.0).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Surface geometry can instantiate itself from all other surface types such as Spheres, Cylinders Single-Face BReps and Cones (incomplete list).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return HTML.HtmlFormat()
    End Function

    ''' <summary>
    ''' Runs after the base class has collected the data, and changes the data only when
    ''' m_UnitDomain is set. Null and invalid entries are left as they are.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()

      If (Me.m_UnitDomain) Then
        For Each mySubList As List(Of GH_Surface) In Me.m_VolatileData.Branches
          For i As Integer = 0 To mySubList.Count - 1
            Dim mySurface As GH_Surface = mySubList(i)
            If (mySurface Is Nothing) Then Continue For
            If (mySurface.IsValid = False) Then Continue For

            'If the surface is already unit'ed, then skip to the next surface as we don't have to have to reparameterise us...
            If mySurface.Surface.Domain(0).m_t(0) = 0 AndAlso mySurface.Surface.Domain(0).m_t(1) = 1 AndAlso mySurface.Surface.Domain(1).m_t(0) = 0 AndAlso mySurface.Surface.Domain(1).m_t(1) = 1 Then
              Continue For
            End If

            ' Example: a surface with u domain [0, 5] and v domain [2, 3] fails the exact check
            ' above and is swapped for a duplicate with both domains set to [0, 1]. SetDomain is
            ' applied to the duplicate, not to the collected item.
            Dim myFace As GH_Surface = mySurface.DuplicateSurfaceGeometry()
            myFace.Face.SetDomain(New OnInterval(0, 1), New OnInterval(0, 1))
            ' Assigning by index replaces the entry inside the volatile data branch itself.
            mySubList(i) = myFace
          Next i
        Next
      End If

    End Sub
#End Region

#Region " Guid "
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{DEAF8653-5528-4286-807C-3DE8B8DAD781}")
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Stores the flag under UnitizeStream after the base data, and returns the base result; Read
    ''' must use the same key.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim myResult As Boolean = MyBase.Write(writer)

      writer.SetBoolean("UnitizeStream", m_UnitDomain)

      Return myResult
    End Function
    ''' <summary>
    ''' Restores the flag from the same UnitizeStream key after the base data has been read, and
    ''' returns the base result.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim myresult As Boolean = MyBase.Read(reader)

      m_UnitDomain = reader.GetBoolean("UnitizeStream")

      Return myresult
    End Function

  End Class

End Namespace
