' Holds the settings of a user-defined button (name, description, icon, two code strings and three
' requirement flags) and saves and loads them through the GH_IO key-value writer and reader.
' Changing either code string clears the matching cached instance field, so a cached instance only
' lasts while its source text stays the same. The file also declares a branch graphic type that
' stores a path, text, bounds and four Bezier points.
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Data
Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Represents a custom button.
  ''' </summary>
  Public Class GH_CustomButton
    Implements GH_ISerializable

#Region " Member variables "
    Private m_name As String
    Private m_description As String
    Private m_icon As Bitmap
    Private m_runCode As String
    Private m_requireCode As String
    Private m_useRequireCode As Boolean
    Private m_requireDocument As Boolean
    Private m_requireObjects As Boolean
    Private m_requireSelection As Boolean
    Private m_runCodeInstance As GH_CustomButtonRunCode
    Private m_requireCodeInstance As GH_CustomButtonRequireFilter
#End Region

    Public Sub New()
    End Sub

#Region " Public members "

    ''' <summary>
    ''' Gets/Sets the name of this Button.
    ''' </summary>
    Public Property Name As String
      Get
        Return m_name
      End Get
      Set(value As String)
        m_name = value
      End Set
    End Property
    ''' <summary>
    ''' Gets/Sets the description of this Button.
    ''' </summary>
    Public Property Description As String
      Get
        Return m_description
      End Get
      Set(value As String)
        m_description = value
      End Set
    End Property
    ''' <summary>
    ''' Gets/Sets the Icon of this Button.
    ''' </summary>
    Public Property Icon As Bitmap
      Get
        ' When no icon has been assigned, the getter falls back to the shared unknown-object icon,
        ' so callers can draw the result without checking for Nothing first.
        If m_icon IsNot Nothing Then Return m_icon
        Return My.Resources.Res_ObjectIcons.Obj_Unknown_24x24
      End Get
      Set(value As Bitmap)
        m_icon = value
      End Set
    End Property

    ''' <summary>
    ''' Gets/Sets the Run Code of this Button.
    ''' </summary>
    Public Property RunCode As String
      Get
        Return m_runCode
      End Get
      Set(value As String)
        ' String.Compare treats two Nothing values as equal, so assigning the same text again
        ' keeps the cached run instance. Any real change, including to or from Nothing, clears it.
        If String.Compare(m_runCode, value) <> 0 Then
          m_runCode = value
          m_runCodeInstance = Nothing
        End If
      End Set
    End Property
    ''' <summary>
    ''' Gets/Sets the Require Code of this Button.
    ''' </summary>
    Public Property RequireCode As String
      Get
        Return m_requireCode
      End Get
      Set(value As String)
        ' This follows the same rule as RunCode. Only a real text change clears the cached
        ' require-filter instance.
        If String.Compare(m_requireCode, value) <> 0 Then
          m_requireCode = value
          m_requireCodeInstance = Nothing
        End If
      End Set
    End Property
    ''' <summary>
    ''' This flag is serialized under the key "UseRequireCode", not under its property name.
    ''' </summary>
    Public Property UseCustomRequirementCode As Boolean
      Get
        Return m_useRequireCode
      End Get
      Set(value As Boolean)
        m_useRequireCode = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether this button requires a document.
    ''' </summary>
    Public Property RequireDocument As Boolean
      Get
        Return m_requireDocument
      End Get
      Set(value As Boolean)
        m_requireDocument = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets whether this button requires objects in the document.
    ''' </summary>
    Public Property RequireObjects As Boolean
      Get
        Return m_requireObjects
      End Get
      Set(value As Boolean)
        m_requireObjects = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets whether this button requires selected objects in the document.
    ''' </summary>
    Public Property RequireSelection As Boolean
      Get
        Return m_requireSelection
      End Get
      Set(value As Boolean)
        m_requireSelection = value
      End Set
    End Property
    ''' <summary>
    ''' Within this class the field is only ever set to Nothing, which happens whenever RunCode
    ''' changes text, including during Read.
    ''' </summary>
    Public ReadOnly Property RunCodeInstance As GH_CustomButtonRunCode
      Get
        Return m_runCodeInstance
      End Get
    End Property
    Public ReadOnly Property RequireCodeInstance As GH_CustomButtonRequireFilter
      Get
        Return m_requireCodeInstance
      End Get
    End Property

    ''' <summary>
    ''' The keys written here must match those in Read exactly, or the values are lost on reload.
    ''' </summary>
    Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      writer.SetString("Name", Me.Name)
      writer.SetString("Description", Me.Description)
      writer.SetString("RunCode", Me.RunCode)
      writer.SetString("RequireCode", Me.RequireCode)
      writer.SetBoolean("UseRequireCode", Me.UseCustomRequirementCode)
      writer.SetBoolean("RequireDocument", Me.RequireDocument)
      writer.SetBoolean("RequireObjects", Me.RequireObjects)
      writer.SetBoolean("RequireSelection", Me.RequireSelection)

      ' This tests the field rather than the Icon property, so the fallback icon is never written.
      ' A button without its own icon therefore reloads without one.
      If m_icon IsNot Nothing Then
        writer.SetDrawingBitmap("Icon", Me.Icon)
      End If

      Return True
    End Function

    ''' <summary>
    ''' Values pass through the property setters, so a loaded code string that differs from the
    ''' current one also drops the cached instance.
    ''' </summary>
    Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      Me.Name = reader.GetString("Name")
      Me.Description = reader.GetString("Description")
      Me.RunCode = reader.GetString("RunCode")
      Me.RequireCode = reader.GetString("RequireCode")
      Me.UseCustomRequirementCode = reader.GetBoolean("UseRequireCode")
      Me.RequireDocument = reader.GetBoolean("RequireDocument")
      Me.RequireObjects = reader.GetBoolean("RequireObjects")
      Me.RequireSelection = reader.GetBoolean("RequireSelection")

      ' The icon key is optional because Write skips it when no icon is set. Clearing the field in
      ' the Else branch keeps an earlier icon from surviving a reload.
      If reader.ItemExists("Icon") Then
        Me.Icon = reader.GetDrawingBitmap("Icon")
      Else
        Me.Icon = Nothing
      End If

      Return True
    End Function
#End Region

  End Class


  Public Class GH_DataTreeGraphic

  End Class


  Public Class GH_DataTreeBranchGraphic
    Private m_path As GH_Path
    Private m_text As String

    Private m_bezierBounds As RectangleF
    ''' <summary>
    ''' These four points hold the start point, two control points and end point of a cubic Bezier
    ''' curve.
    ''' </summary>
    Private m_bezierPoints() As PointF

    Public Sub New()
      ' ReDim 0 To 3 gives four elements, each starting at PointF.Empty, which is (0, 0).
      ReDim m_bezierPoints(0 To 3)
    End Sub

    Public Sub RenderFullBranch(graphics As Graphics, colour As Color)
    End Sub
    Public Sub RenderPartialBranch(graphics As Graphics, colour As Color)
    End Sub
  End Class

End Namespace
