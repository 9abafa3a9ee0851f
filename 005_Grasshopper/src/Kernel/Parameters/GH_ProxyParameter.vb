' Placeholder parameter that holds the Guid of an object left unresolved after reading a file. It
' reports itself as hidden, floating, not previewable and not bakeable. The constructor gives the
' base an instance description and False, creates the attributes, and then stores the Guid in a
' GH_Guid wrapper that ProxyGuid unwraps. InstanceDescription and VolatileDataDescription both
' return Nothing, and GH_ProxyParameterAttributes does the drawing.
Imports System
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Parameters
    Public NotInheritable Class GH_ProxyParameter : Inherits GH_Param(Of GH_Guid) : Implements IGH_ProxyParameter

        ''' <summary>
        ''' The wrapper is created by the field initializer, which runs after MyBase.New and before
        ''' the rest of the constructor. The constructor can therefore assign Value to it directly.
        ''' </summary>
        Private m_UUID As New GH_Guid
        Public Sub New(ByVal nUUID As Guid)
            MyBase.New(New GH_InstanceDescription("Unresolved Proxy", "~", "Represents a proxy parameter which remained unresolved after a botched file IO operation.", "Kernel"), False)

            ' Attributes are created before the Guid is assigned. The GH_ProxyParameterAttributes
            ' constructor shown only passes the owner to its base and reads nothing from the Guid.
            Me.CreateAttributes()
            ' Once set here, the Guid is only read through ProxyGuid in the shown code.
            Me.m_UUID.Value = nUUID
        End Sub

        Public ReadOnly Property ProxyGuid() As System.Guid Implements IGH_ProxyParameter.ProxyGuid
            Get
                Return Me.m_UUID.Value
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Public Overrides Sub CreateAttributes()
            Me.Attributes = New GH_ProxyParameterAttributes(Me)
        End Sub
        Public Overrides ReadOnly Property InstanceDescription() As String
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property IsBakeCapable() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property Kind() As GH_ParamKind
            Get
                Return GH_ParamKind.floating
            End Get
        End Property
        Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
            Get
                Return False
            End Get
        End Property
        Protected Overrides Function VolatileDataDescription() As String
            Return Nothing
        End Function
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' The same fixed literal is parsed on every call, so all proxies share one
                ' component id regardless of the Guid they wrap.
                Return New Guid("{9F3A2ED3-6486-441e-8DAC-CF7B6E3B33D1}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
            Get
                ' The error bitmap marks the proxy visually on the canvas.
                Return My.Resources.Error_24x24
            End Get
        End Property

    End Class
End Namespace
