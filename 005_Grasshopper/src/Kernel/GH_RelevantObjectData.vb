' GH_RelevantObjectData records a canvas point and, once a Create method has run, the document
' object found there and what kind of hit it was: a plain object, a group, an input or output
' grip, or a balloon. Each Create method rejects a null argument, resets the stored type and
' object through ClearData, then sets both, so the latest call replaces any earlier result. The
' point is fixed by the constructor. The read-only properties expose the stored state, and
' Parameter uses the point to work out which parameter was hit.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports System.Windows.Forms

Namespace Grasshopper.Kernel
  Public Class GH_RelevantObjectData

    '''''''''''''''''''''''''''''''''''
    ' Methods to create RelevantData '
    '''''''''''''''''''''''''''''''''''

#Region "Create Relevant Data"

    ''' <summary>
    ''' Stays none, with m_obj Nothing, until one of the Create methods runs.
    ''' </summary>
    Private m_type As GH_ObjectSpecies = GH_ObjectSpecies.none
    Private m_obj As IGH_DocumentObject
    ''' <summary>
    ''' Set only in the constructor; Parameter tests it against attribute pick regions.
    ''' </summary>
    Private m_point As System.Drawing.PointF

    ''' <summary>
    ''' Construct relevant data given a point. The actual relevant object
    ''' and its type will be filled in later when the point is checked against
    ''' the various regions of a particular GH component.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pt As System.Drawing.PointF)
      m_point = pt
    End Sub

    ''' <summary>
    ''' Resets type and object together so that no Create call can leave a value from a previous
    ''' hit.
    ''' </summary>
    Private Sub ClearData()
      m_type = GH_ObjectSpecies.none
      m_obj = Nothing
    End Sub

    Public Sub CreateObjectData(ByVal obj As IGH_DocumentObject)
      If obj Is Nothing Then Throw New ArgumentNullException("obj")
      Call ClearData()
      m_type = GH_ObjectSpecies.doc_object
      m_obj = obj
    End Sub

    Public Sub CreateGroupData(ByVal group As GH_Group)
      If group Is Nothing Then Throw New ArgumentNullException("group")
      Call ClearData()
      m_type = GH_ObjectSpecies.group
      m_obj = group
    End Sub

    ''' <summary>
    ''' is_input picks the species, so True gives grip_in and False gives grip_out.
    ''' </summary>
    Public Sub CreateGripData(ByVal obj As IGH_DocumentObject, ByVal is_input As Boolean)
      If obj Is Nothing Then Throw New ArgumentNullException("obj")
      Call ClearData()
      If is_input Then
        m_type = GH_ObjectSpecies.grip_in
      Else
        m_type = GH_ObjectSpecies.grip_out
      End If
      m_obj = obj
    End Sub

    Public Sub CreateBalloonData(ByVal obj As IGH_DocumentObject)
      If obj Is Nothing Then Throw New ArgumentNullException("obj")
      Call ClearData()
      m_type = GH_ObjectSpecies.balloon
      m_obj = obj
    End Sub

    Public Sub CreateWireData()
      Throw New MethodAccessException("Method CreateWireData() hasn't been implemented yet")
    End Sub

#End Region

#Region "Readonly Relevant Data"

    Public ReadOnly Property Point() As System.Drawing.PointF
      Get
        Return m_point
      End Get
    End Property

    Public ReadOnly Property ObjectType() As GH_ObjectSpecies
      Get
        Return m_type
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no object has been stored, and Parameter relies on that before walking
    ''' the attribute tree.
    ''' </summary>
    Public ReadOnly Property Attributes() As IGH_Attributes
      Get
        If m_obj Is Nothing Then Return Nothing
        Return m_obj.Attributes
      End Get
    End Property

    Public ReadOnly Property [Object]() As IGH_DocumentObject
      Get
        Return m_obj
      End Get
    End Property
    Public ReadOnly Property TopLevelObject() As IGH_DocumentObject
      Get
        Return m_obj.Attributes.GetTopLevel.DocObject
      End Get
    End Property
    Public ReadOnly Property IsTopLevelObject() As Boolean
      Get
        Return m_obj.Attributes.IsTopLevel
      End Get
    End Property

    ''' <summary>
    ''' A stored object that is itself a parameter is returned at once. Otherwise the object's
    ''' attribute tree is flattened into a list, and the first attribute whose pick region contains
    ''' m_point and whose document object is a parameter wins; if none matches, Nothing is returned.
    ''' </summary>
    Public ReadOnly Property Parameter() As IGH_Param
      Get
        If (m_obj Is Nothing) Then Return Nothing

        If (TypeOf m_obj Is IGH_Param) Then Return DirectCast(m_obj, IGH_Param)

        If (Attributes IsNot Nothing) Then
          Dim list_atts As System.Collections.Generic.List(Of IGH_Attributes) = New System.Collections.Generic.List(Of IGH_Attributes)()
          Attributes.AppendToAttributeTree(list_atts)
          ' Reversing the list makes the attributes appended last the first ones to be tested.
          list_atts.Reverse()
          For Each att As IGH_Attributes In list_atts
            If (att.IsPickRegion(m_point)) Then
              If (TypeOf att.DocObject Is IGH_Param) Then
                Return DirectCast(att.DocObject, IGH_Param)
              End If
            End If
          Next
        End If

        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Depends only on the runtime type of the stored object, not on m_type.
    ''' </summary>
    Public ReadOnly Property Group() As GH_Group
      Get
        If m_obj Is Nothing Then Return Nothing
        If TypeOf m_obj Is GH_Group Then
          Return DirectCast(m_obj, GH_Group)
        Else
          Return Nothing
        End If
      End Get
    End Property

#End Region

  End Class
End Namespace
