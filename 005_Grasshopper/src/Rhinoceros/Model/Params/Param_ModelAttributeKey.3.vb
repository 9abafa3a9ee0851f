' A persistent parameter for model attribute keys that offers no prompting and fills a Windows
' Forms combo box with attribute paths. ReloadComboBox stores the combo, clears it and, according
' to AttributeSource, calls GetAttributesList on the ObjectAttributes or RhinoDoc type.
' GetAttributesList writes into the stored combo, so ReloadComboBox must set it first. Curve and
' point sources leave the list empty.
Imports System.Collections.Generic
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino.ApplicationSettings
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Model.Params
  ''' <summary>
  ''' Represents a Rhino attribute key parameter.
  ''' </summary>
  Public Class Param_ModelAttributeKey
    Inherits GH_PersistentParam(Of GH_ModelAttributeKey)

#Region " Interface "
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("8aaccad3-297b-4763-8b2b-0ded0ee837fb")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Combined flags: the parameter is listed in the tertiary group and also marked dormant.
        Return GH_Exposure.tertiary Or GH_Exposure.dormant
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return Resources.ParamModelAttributeKey
      End Get
    End Property
#End Region

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelAttributeKey
      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_ModelAttributeKey
      Return New GH_ModelAttributeKey
    End Function

#Region " IO "
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then Return False

      Return True
    End Function
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then Return False

      Return True
    End Function

    ''' <summary>
    ''' Chooses which Rhino type ReloadComboBox lists; the Read and Write overrides above do not
    ''' handle it.
    ''' </summary>
    Public Property AttributeSource As GH_ModelAttributeKey.Source

#End Region

#Region " Params.GH_GeometryParam "
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelAttributeKey) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelAttributeKey)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

    ''' <summary>
    ''' The combo last passed to ReloadComboBox; GetAttributesList adds to it, so it is Nothing
    ''' until a reload has happened.
    ''' </summary>
    Private _combo As ComboBox

#Region " Menu "
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Public Sub ReloadComboBox(combo As ComboBox)
      _combo = combo
      ' BeginUpdate and EndUpdate bracket the clear and refill so the control redraws once.
      combo.BeginUpdate()
      combo.Items.Clear()
      Select Case AttributeSource
        Case GH_ModelAttributeKey.Source.Object
          GetAttributesList(GetType(Rhino.DocObjects.ObjectAttributes), Nothing, "")
        Case GH_ModelAttributeKey.Source.Document
          GetAttributesList(GetType(Rhino.RhinoDoc), Nothing, "")
        Case GH_ModelAttributeKey.Source.CurveGeometry

        Case GH_ModelAttributeKey.Source.PointGeometry

      End Select
      combo.EndUpdate()
    End Sub

    Public Sub GetAttributesList(objType As Type, propList As HashSet(Of String), path As String)
      ' A Nothing set starts empty and a Nothing path becomes "*". The path is added as an item
      ' only when the set does not already hold it, and nothing is added to the set here.
      If propList Is Nothing Then propList = New HashSet(Of String)
      If path Is Nothing Then path = "*"
      If Not propList.Contains(path) Then
        _combo.Items.Add(path)
      End If

      ' Each public property of objType is only written to debug output, with an extra line for
      ' types in the listed namespaces. The loop adds no combo items and does not recurse.
      Dim props = objType.GetProperties()
      For Each prop In props
        Debug.Print("name: " & prop.Name & " type: " & prop.PropertyType.ToString)
        If prop.PropertyType.Namespace = "Rhino.DocObjects" _
           Or prop.PropertyType.Namespace = "Rhino.Geometry" _
           Or prop.PropertyType.Namespace = "System.Geometry" _
           Or prop.PropertyType.Namespace = "System" _
           Or prop.PropertyType.Namespace = "Grasshopper.Kernel" Then
          Debug.Print("Don't recurse into name: " & prop.Name & " type: " & prop.PropertyType.ToString)
        End If
      Next
    End Sub

#End Region

  End Class
End Namespace
