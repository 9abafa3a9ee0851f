Imports System.Drawing

Namespace Grasshopper.GUI
''' <summary>
''' Provides static methods for setting up double buffering.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class EH_DoubleBuffer

    ''' <summary>
    ''' Private so the class is used only through its shared methods.
    ''' </summary>
    Private Sub New()

        'This module cannot be instantiated.

    End Sub

#Region "Methods"
    ''' <summary>
    ''' Attacha a double buffer to a control.
    ''' </summary>
    ''' <param name="sender">The control to double buffer.</param>
    ''' <param name="pGraphics">A BufferedGraphics instance that will be allocated for the specified control.</param>
    ''' <param name="pBuffer">A BufferedGraphicsContext buffer manager instance that will be used for double buffering.</param>
    ''' <param name="Region">A rectangle defining the region for the BufferedGraphics to cover.</param>
    ''' <returns>An EH_DoubleBufferResult value.</returns>
    Public Shared Function Create(ByVal sender As System.Windows.Forms.Control, ByRef pGraphics As BufferedGraphics, ByRef pBuffer As BufferedGraphicsContext, ByVal Region As Rectangle) As EH_DoubleBufferResult

        'Make sure there is no graphics buffer defined.
        If (Not pGraphics Is Nothing) Then pGraphics.Dispose() : pGraphics = Nothing

        'Make sure the supplied region is actually possible to draw in.
        If (Region.Height < 2) Then Return EH_DoubleBufferResult.InvalidClientArea
        ' Regions under 2 pixels on either side are rejected; pGraphics is then already Nothing
        ' and pBuffer is left unchanged.
        If (Region.Width < 2) Then Return EH_DoubleBufferResult.InvalidClientArea

        'Assign a new buffer manager.
        pBuffer = BufferedGraphicsManager.Current

        'Allocate a new graphics instance.
        pGraphics = pBuffer.Allocate(sender.CreateGraphics, Region)

        'Return success value.
        Return EH_DoubleBufferResult.Success

    End Function
#End Region

End Class

''' <summary>
''' Provides a custom panel implementation with built in doublebuffering and real time resize redraw.
''' </summary>
''' <remarks></remarks>
Public Class EH_DoubleBufferedPanel
    Inherits Panel

    ''' <summary>
    ''' OptimizedDoubleBuffer only avoids flicker when background erase also happens in WM_PAINT;
    ''' ResizeRedraw repaints the whole surface on every resize instead of just the exposed strip.
    ''' </summary>
    Public Sub New()

        'Set up the paint styles.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)          'Set this to true to enable double buffering.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)                   'Set this to true to redraw when control is scaled.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)           'Set this to true to prevent back ground erase.

    End Sub
End Class
End Namespace
