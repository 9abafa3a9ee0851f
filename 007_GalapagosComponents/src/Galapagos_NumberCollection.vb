' Defines a hidden Grasshopper parameter that holds GH_Number values plus a mutation Range
' interval. CreateAttributes pairs it with a floating attribute class that draws no input grip.
' The context menu adds a "Mutation Range" item whose click routes through Menu_RangeClicked to
' DisplaySettings.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Rhino.Geometry.Collections
Imports Rhino.Geometry
Imports System.Drawing

Public Class Galapagos_NumberCollectionAttributes : Inherits GH_FloatingParamAttributes

    ''' <summary>
    ''' Returning False means the canvas draws no input grip, so no wires can be connected into this
    ''' parameter.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The constructor takes the concrete parameter type, so these attributes can only be paired
    ''' with Galapagos_NumberCollection.
    ''' </summary>
    Public Sub New(ByVal param As Galapagos_NumberCollection)
        MyBase.New(param)
    End Sub

    Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
        MyBase.PrepareForRender(canvas)
    End Sub

End Class

Public Class Galapagos_NumberCollection
    Inherits GH_Param(Of GH_Number)

#Region "Constructors"

    Public Sub New()
        MyBase.New(New GH_InstanceDescription("Number Collection", "Numbers", "A collection of numbers with a mutation range", "Params", "Util"))
    End Sub

    Public Overrides Sub CreateAttributes()
        m_attributes = New Galapagos_NumberCollectionAttributes(Me)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Hidden exposure keeps the parameter off the toolbar panels.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' This fixed Guid identifies the object when documents are saved and reopened, so
            ' changing it stops existing files from loading it.
            Return New Guid("{6D62DC91-25DC-415c-A3B3-03D0A39C575A}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Interval is a structure, so it stays 0 to 0 until Range is assigned.
    ''' </summary>
    Private m_range As Interval
    Public Property Range() As Interval
        Get
            Return Me.m_range
        End Get
        Set(ByVal value As Interval)
            Me.m_range = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
        MyBase.AppendAdditionalMenuItems(menu)

        ' The separators set the added item apart from the base menu entries.
        GH_DocumentObject.Menu_AppendSeparator(menu)
        GH_DocumentObject.Menu_AppendItem(menu, "Mutation Range", AddressOf Menu_RangeClicked)
        GH_DocumentObject.Menu_AppendSeparator(menu)
    End Sub

    Private Sub Menu_RangeClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.DisplaySettings()
    End Sub

    Public Sub DisplaySettings()

    End Sub

#End Region

End Class
