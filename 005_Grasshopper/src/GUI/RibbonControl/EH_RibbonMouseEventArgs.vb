' Ribbon mouse event arguments that carry, besides the usual mouse data, the interactive object
' that currently owns the pointer and whether that ownership was just released. Handlers claim
' ownership with NewActiveObject on a press and give it up with ReleaseActiveObject; Reset clears
' both values.
Namespace Grasshopper.GUI.RibbonControl
    Public Class EH_RibbonMouseEventArgs
        Inherits MouseEventArgs

        Protected m_activeobject As IEH_RibbonInteractiveObject
        Protected m_release As Boolean

        Public Sub New(ByVal e As MouseEventArgs)
            ' Copies the button, click count, position and wheel delta; no active object is set.
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
            m_release = False
        End Sub

        Public Sub New(ByVal e As MouseEventArgs, ByVal nActiveObject As IEH_RibbonInteractiveObject)
            Me.New(e)
            m_activeobject = nActiveObject
        End Sub

        Public Sub Reset()
            m_activeobject = Nothing
            m_release = False
        End Sub

#Region "Properties"
        Public ReadOnly Property ActiveObject() As IEH_RibbonInteractiveObject
            Get
                Return m_activeobject
            End Get
        End Property
        Public ReadOnly Property IsActiveObject() As Boolean
            Get
                Return Not m_activeobject Is Nothing
            End Get
        End Property
        Public ReadOnly Property Release() As Boolean
            Get
                Return m_release
            End Get
        End Property
#End Region

#Region "Methods"
        Public Sub NewActiveObject(ByVal nObject As IEH_RibbonInteractiveObject)
            m_activeobject = nObject
            ' A new claim clears any earlier release flag.
            m_release = False
        End Sub
        Public Sub ReleaseActiveObject()
            m_activeobject = Nothing
            m_release = True
        End Sub
        ''' <summary>
        ''' Releases only when the caller is the current owner, so another object's ownership is
        ''' left intact.
        ''' </summary>
        Public Sub ReleaseActiveObject(ByVal owner_filter As IEH_RibbonInteractiveObject)
            If owner_filter IsNot m_activeobject Then Return

            m_activeobject = Nothing
            m_release = True
        End Sub
#End Region

    End Class
End Namespace
