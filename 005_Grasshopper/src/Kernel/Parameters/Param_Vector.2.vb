' Provides an expression-capable parameter for GH_Vector data, with an optional unitize mode. The
' m_unitize flag is toggled from the context menu and kept through Write and Read. It is checked
' each time volatile data is collected: every valid vector is scaled to length one before the base
' handler runs, and a state tag shows that the mode is on. Expressions work on GH_Variant values,
' reached through ConvertT2Var and ConvertVar2T. Interactive prompting is disabled.
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Represents an Expression Param with Vector Data.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{56B92EAB-D121-43f7-94D3-6CD8F0DDEAD8}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9103C240-A6A9-4223-9B42-DBD19BF38E2B}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{D3D195EA-2D59-4ffa-90B1-8B7FF3369F69}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{79F9FBB3-8F1D-4d9a-88A9-F7961B1012CD}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{318DACD7-9073-4ede-B043-A0C132EB77E0}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{A50FCD4A-CF42-4c3f-8616-022761E6CC93}")>
  Public Class Param_Vector : Inherits GH_ExpressionParam(Of GH_Vector)

    ''' <summary>
    ''' Backing field for Unitize. It is False on a new instance, and Write and Read access it
    ''' directly.
    ''' </summary>
    Private m_unitize As Boolean

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Vec", "Vec", "Provides expression access to Vector data", "Params", "Primitive"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{819b1560-02fe-4e89-a288-640ec1b8b1d8}")
      End Get
    End Property

    Protected Overrides Function InstantiateT() As GH_Vector
      Return New GH_Vector
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Vector
      Return Nothing
    End Function

#End Region

#Region "Menu Items"

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Vector) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Vector)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "Properties"


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Vector"
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.icon_param_vec
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p>A Vector in 3 dimensional space represents a look direction and magnitude. Mathematically it differs from a Point3d because it is an exact quantity. That means there is no position to them, only direction and length.</p>" _
              & "<p>In Grasshopper almost all Curve based geometry has a Vector3D component.</p>"
    End Function

    Public Property Unitize() As Boolean
      Get
        Return m_unitize
      End Get
      Set(value As Boolean)
        ' The Options event is raised only on a real change, so assigning the current value again
        ' does nothing.
        If m_unitize <> value Then
          m_unitize = value
          OnObjectChanged(GH_ObjectEventType.Options)
        End If
      End Set
    End Property

    ''' <summary>
    ''' Unitizing happens before the base handler is called, so the base handler already sees the
    ''' scaled vectors.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()

      If Not Unitize Then
        MyBase.OnVolatileDataCollected()
        Exit Sub
      End If

      ' Vectors are rewritten in place inside the collected data, so downstream objects receive
      ' the unitized values.
      For Each goo As IGH_Goo In VolatileData.AllData(True)
        Dim vec = TryCast(goo, GH_Vector)
        ' Items that are not GH_Vector are skipped.
        If vec Is Nothing Then Continue For

        ' Invalid vectors are left as they are. A valid (3,4,0) has length 5 and becomes
        ' (0.6,0.8,0).
        If vec.Value.IsValid Then
          ' Vector3d is a structure, so Value returns a copy. The copy is unitized locally and
          ' then assigned back; calling Unitize on vec.Value directly would change nothing stored.
          Dim unit = vec.Value
          unit.Unitize()
          vec.Value = unit
        End If
      Next

      ' The base handler runs on both paths: directly when unitizing is off, and here after the
      ' loop when it is on.
      MyBase.OnVolatileDataCollected()
    End Sub

#End Region

#Region "User Interface"

    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim list = MyBase.StateTags
        ' The tag is appended only while unitizing is on.
        If Unitize Then list.Add(New GH_StateTag("Unit", "All vectors are unitized"))
        Return list
      End Get
    End Property

    ''' <summary>
    ''' Appends additional menu options
    ''' </summary>
    ''' <param name="menu"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      ' The menu item's checked state mirrors the current Unitize value.
      GH_DocumentObject.Menu_AppendItem(menu, "Unitize", AddressOf Menu_UnitizeClicked, True, Unitize)
      MyBase.AppendAdditionalMenuItems(menu)
    End Sub
    Private Sub Menu_UnitizeClicked(sender As Object, e As EventArgs)
      ' The undo record is taken before the flag flips, so undoing restores the previous setting.
      RecordUndoEvent("Changed Unitize")
      Unitize = Not Unitize
      ' Expiring the solution recollects the data, which applies or drops unitizing.
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' RemoveEffects removes all Expression Effect as no change in value is possible
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub RemoveEffects()
      ' Clears the expression text.
      Expression = ""
    End Sub


#End Region

#Region "Convert functions"

    ''' <summary>
    ''' Cast a GH_Vector object to GH_Variant
    ''' </summary>
    Protected Overrides Function ConvertT2Var(T As GH_Vector) As GH_Variant
      Return T.ToVariant()
    End Function
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Vector
      ' The variant is read as a point, and the primary conversion turns it into a vector.
      Return GH_Convert.ToGHVector(var.ToPoint(), GH_Conversion.Primary)
    End Function

#End Region

#Region "Serialization"

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The key is written only when unitizing is on. A stored True is therefore the only value
      ' ever saved.
      If m_unitize Then
        writer.SetBoolean("unitizedvector", Unitize)
      End If
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean

      ' When the key is absent, m_unitize keeps its current value, which is False on a new
      ' instance.
      If (reader.ItemExists("unitizedvector")) Then
        m_unitize = reader.GetBoolean("unitizedvector")
      End If


      Return MyBase.Read(reader)
    End Function

#End Region
  End Class

End Namespace
