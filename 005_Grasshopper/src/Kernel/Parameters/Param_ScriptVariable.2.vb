' Generic-object parameter for script inputs that adds an optional type hint, a list of hints and
' a tree-access flag. After collection, each non-null item is test-cast with the type hint, and
' every failure adds a warning. The data itself is not replaced by the cast result. ShowHints only
' reflects whether the hint list exists. Write stores the switch and, when it is on, the hint's
' type name, while Read restores only the switch.
Imports System.Linq
Imports System.Collections.Generic
Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a special parameter for manipulating the Script editors.
  ''' </summary>
  Public Class Param_ScriptVariable
    Inherits Param_GenericObject

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of the parameter.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Properties"

    Public Property ShowHints As Boolean
      Get
        ' True exactly when the hint list exists.
        Return If(m_hints IsNot Nothing, True, False)
      End Get
      Set(value As Boolean)
        If value Then
          ' Setting True always installs a new empty list, even if a list with entries already
          ' existed.
          m_hints = New List(Of IGH_TypeHint)
        Else
          m_hints = Nothing
        End If
      End Set
    End Property

    Public Property TypeHint As IGH_TypeHint
      Get
        Return m_typehint
      End Get
      Set(value As IGH_TypeHint)
        m_typehint = value
        ' Changing the hint expires the solution with a recompute and then raises
        ' OnParametersChanged through Params.
        ExpireSolution(True)
        Params.OnParametersChanged()
      End Set
    End Property

    Public Property Hints As List(Of IGH_TypeHint)
      Get
        Return m_hints
      End Get
      Set(value As List(Of IGH_TypeHint))
        ' Assigning Nothing here also turns ShowHints off, because ShowHints reads this same
        ' field.
        m_hints = value
      End Set
    End Property

#End Region

#Region "Methods"

    Protected Overrides Sub OnVolatileDataCollected()
      ' The base runs first, so the cast check sees the collected data.
      MyBase.OnVolatileDataCollected()

      ' With no hint set, no items are checked and no warnings are added.
      If TypeHint Is Nothing Then Return

      ' Branches are addressed by index from 0 to PathCount - 1.
      For p As Integer = 0 To PathCount - 1
        Dim branch As List(Of IGH_Goo) = VolatileData.Branch(p)
        For i As Integer = 0 To branch.Count - 1
          If branch(i) Is Nothing Then Continue For
          Dim target As Object = Nothing
          ' The cast output in target is discarded; only success matters. One warning is added for
          ' every item that fails.
          If Not TypeHint.Cast(branch(i), target) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Data could not be cast to " & TypeHint.TypeName)
          End If
        Next
      Next

    End Sub

#End Region

#Region "IO"

    ''' <summary>
    ''' Auto-implemented; the Write and Read shown here do not store it.
    ''' </summary>
    Public Property AllowTreeAccess As Boolean

    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        ' Without sources the text is fixed, whatever data is present.
        If (SourceCount = 0) Then
          Return "Empty script variable"
        End If

        Dim _Type_name As String = "Objects"
        If (VolatileDataCount = 1) Then
          ' Example: a variable named x holding 7 reads "x (Value: 7 {Objects})".
          Return String.Concat(New String() {Name, " (Value: ", VolatileData.AllData(True).First().ToString, " {", _Type_name, "})"})
        End If
        ' Example: 4 values read "x (Collection of 4 Objects)". The label is always the literal
        ' "Objects".
        Return String.Concat(New String() {Name, " (Collection of ", VolatileDataCount.ToString, " ", _Type_name, ")"})
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' Without a help server, or with a browser other than "Grasshopper", the fixed fallback
      ' address is returned. Otherwise the bundled script variable page is used.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_scriptvariable
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.IconPanel_ObjectVariable
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("DFD97842-F530-42db-9F73-CD0902F4D4C7")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

#End Region

#Region "UI"

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The tree-access item is appended after the base items.
      Menu_AppendAllowTreeAccess(menu)
    End Sub

#End Region

#Region "Serialization"

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The base result is ignored, and this method always returns True.
      MyBase.Write(writer)
      writer.SetBoolean("Hints", ShowHints)
      If ShowHints Then
        ' When hints are shown but no hint is set, the literal "NULL" is written instead of a type
        ' name.
        writer.SetString("TypeHint", If(TypeHint Is Nothing, "NULL", TypeHint.TypeName))
      End If
      Return True

    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      MyBase.Read(reader)
      ' Only the switch is restored. TypeHint is not read back, so a True switch yields an empty
      ' hint list and no hint.
      If reader.ItemExists("Hints") Then
        ShowHints = reader.GetBoolean("Hints")
      End If
      Return True

    End Function

#End Region

#Region "Members"
    ''' <summary>
    ''' Nothing means hints are off. See ShowHints.
    ''' </summary>
    Private m_hints As List(Of IGH_TypeHint)
    ''' <summary>
    ''' The hint used for cast checks after collection; when Nothing, the checks are skipped.
    ''' </summary>
    Private m_typehint As IGH_TypeHint
#End Region

  End Class
End Namespace
