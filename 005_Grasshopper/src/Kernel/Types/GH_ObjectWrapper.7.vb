' Carries an arbitrary object, or Nothing, so that values of any type can travel as Grasshopper
' data. When the content is itself Goo, duplication, casting and validity are delegated to it.
' Baking is passed on only when the content can bake itself. Other content is stored and copied by
' reference and cannot be cast to anything.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types

Imports RMA.OpenNURBS
Imports RMA.Rhino

Imports System.Collections

Namespace Grasshopper.Kernel.Types
''' <summary>
''' GH_ObjectWrapper exists to wrap unsupported data types.
''' </summary>
Partial Public Class GH_ObjectWrapper
    Inherits GH_Goo
    Implements IGH_BakeAwareData

#Region " Construction "
    ''' <summary>
    ''' Creates a new empty instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    Public Sub New(ByVal iOther As Object)
        m_object = iOther
    End Sub
#End Region

#Region " Methods "
    Public Overrides Function Duplicate() As IGH_Goo
        Return DuplicateObject()
    End Function
    ''' <summary>
    ''' Goo content gets its own Duplicate call. Any other object is wrapped again as the same
    ''' reference, so both wrappers share it.
    ''' </summary>
    Public Function DuplicateObject() As GH_ObjectWrapper
        If m_object Is Nothing Then Return New GH_ObjectWrapper
        If TypeOf m_object Is IGH_Goo Then Return New GH_ObjectWrapper(CType(m_object, IGH_Goo).Duplicate)

        Return New GH_ObjectWrapper(m_object)
    End Function
#End Region

    Public Property Value() As Object
        Get
            Return m_object
        End Get
        Set(ByVal value As Object)
            m_object = value
        End Set
    End Property

    ''' <summary>
    ''' Always succeeds: source is stored as Goo when a conversion exists, otherwise it is stored
    ''' unchanged.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
        Dim iGoo As IGH_Goo = GH_Convert.ToGoo(source)

        If iGoo IsNot Nothing Then
            Me.m_object = iGoo
        Else
            Me.m_object = source
        End If

        Return True
    End Function

    ''' <summary>
    ''' Casting works only through Goo content; a raw object or Nothing always yields False.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
        If Me.m_object Is Nothing Then Return False

        If TypeOf Me.m_object Is IGH_Goo Then
            Return (CType(Me.m_object, IGH_Goo).CastTo(Of T)(target))
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns False without touching the document unless the content implements IGH_BakeAwareData.
    ''' The ByRef outputs are filled only by the content's own BakeGeometry.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As MRhinoDoc, _
                                 ByVal att As IRhinoObjectAttributes, _
                                 ByRef obj_guid As Guid, _
                                 ByRef obj_inst As IRhinoObject) As Boolean Implements IGH_BakeAwareData.BakeGeometry
        If (Me.m_object Is Nothing) Then Return False
        If (TypeOf Me.m_object Is IGH_BakeAwareData) = False Then Return False

        Dim ba As IGH_BakeAwareData = CType(Me.m_object, IGH_BakeAwareData)

        Return (ba.BakeGeometry(doc, att, obj_guid, obj_inst))
    End Function

    ''' <summary>
    ''' Empty wrappers are invalid, non-Goo content is always valid, and Goo content reports its own
    ''' validity.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            If (Me.m_object Is Nothing) Then Return False
            If (TypeOf Me.m_object Is IGH_Goo) = False Then Return True

            Return DirectCast(Me.m_object, IGH_Goo).IsValid
        End Get
    End Property
    Public Overrides Function ToString() As String
        If (m_object Is Nothing) Then Return "Null"
        Return m_object.ToString
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
        Get
            Return "Generic goo"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
        Get
            Return "Goo"
        End Get
    End Property
End Class
End Namespace
