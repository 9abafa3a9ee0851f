' Attributes for a parameter that hangs off another object; they keep a reference to that
' parameter and a required parent. The grips they report follow the parameter's kind, and the path
' name joins the top-level owner's nickname to the parameter's own. On the first canvas channel
' they draw the parameter's incoming connections. Duplicate gives the copy the same parameter and
' parent, then copies the remaining default data.
Namespace Grasshopper.Kernel.Attributes

  Public Class EH_LinkedParamAttributes
    Inherits Attributes.EH_Attributes

#Region "Member declaration"
    ''' <summary>
    ''' Typed as IEH_Param, while the Owner property exposes it as IEH_DefinitionObject.
    ''' </summary>
    Protected m_Owner As IEH_Param
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Both arguments are checked before they are stored, and the parent is assigned before the
    ''' owner.
    ''' </summary>
    Public Sub New(ByVal nParam As IEH_Param, ByVal nParent As IEH_Attributes)
      If nParam Is Nothing Then ASSERT_Util.ASSERT(New Guid("{FDF92114-C060-40df-BF80-B7C8EA982FE1}"), "Constructor called with a Null parameter reference")
      If nParent Is Nothing Then ASSERT_Util.ASSERT(New Guid("{6EBA3B79-48DA-4f2f-B295-2EA744B91BCA}"), "Constructor called with a Null parent reference")
      Me.Parent = nParent
      Me.m_Owner = nParam
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        ' A parameter that yields input for m_Owner(False) gets an input grip, and one that yields
        ' output gets an output grip.
        Return (Me.m_Owner(False) = EH_ParamKind.input)
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return (Me.m_Owner(False) = EH_ParamKind.output)
      End Get
    End Property
    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return Me.m_Owner
      End Get
      Set(ByVal value As IEH_DefinitionObject)
        ' A value that fails this check still reaches the CType below.
        If value Is Nothing OrElse Not (TypeOf value Is IEH_Param) Then ASSERT_Util.ASSERT(New Guid("{D5F6EF27-3F3E-4524-A56A-DC3C83FB816B}"), "Cannot assign a non-parameter object to a LinkedParameterAttributes instance")
        Me.m_Owner = CType(value, IEH_Param)
      End Set
    End Property

#End Region

#Region "IEH_Input implementation"
    Public Overrides Function Duplicate() As IEH_Attributes
      ' The copy refers to the same parameter object and the same runtime_parent rather than to
      ' new ones.
      Dim nDuplicate As New EH_LinkedParamAttributes(Me.m_Owner, Me.runtime_parent)
      nDuplicate.CopyDefaultData(Me)
      Return nDuplicate
    End Function
#End Region

#Region "IEH_Attributes implementation"
    Public Overrides ReadOnly Property PathName() As String
      Get
        ' For example, a top-level owner nicknamed Add with this parameter nicknamed A gives
        ' "Add.A".
        Return String.Format("{0}.{1}", Me.GetTopLevel.Owner.NickName, Owner.NickName)
      End Get
    End Property

    Protected Overrides Sub Layout_Internal()
    End Sub
    Protected Overrides Sub Render_Internal(ByVal iCanvas As GUI.Canvas.EH_Canvas, ByVal iChannel As GUI.Canvas.EH_CanvasChannel)
      Select Case iChannel
        Case GUI.Canvas.EH_CanvasChannel.First
          ' Only the First channel draws anything, and a parameter with no sources draws no
          ' connections.
          If Me.m_Owner.SourceCount > 0 Then Me.RenderConnections(iCanvas.Painter, Me.m_Owner.Sources)
      End Select
    End Sub
#End Region

  End Class

End Namespace
