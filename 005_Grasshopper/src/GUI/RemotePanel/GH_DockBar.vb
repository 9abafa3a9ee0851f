' Hosts the shared RcpPanel front end inside a user control and keeps a reference to a Grasshopper
' document. It also defines a small container/object index pair whose parts start out unset. On
' load the panel is docked to fill the control and brought to the front before the text-rendering
' defaults are applied.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Undo.Actions
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports System.Drawing
Imports Wf = System.Windows.Forms

Namespace Grasshopper.GUI.RemotePanel
Partial Public Class GH_Control
    Inherits UserControl

    Private m_doc As GH_Document

    Private Sub GH_RemotePanel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim rcp As GH_FrontEnd = Instances.RcpPanel
        rcp.Dock = Wf.DockStyle.Fill
        rcp.BorderStyle = Wf.BorderStyle.Fixed3D

        Me.Controls.Add(rcp)
        ' Index 0 is the front of the z-order; WinForms docks children from the highest index
        ' down, so a Fill control at 0 takes whatever space other docked children leave.
        Me.Controls.SetChildIndex(rcp, 0)

        ' Called after the panel is added, so the panel is part of the collection passed in.
        GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    ''' <summary>
    ''' Plain storage: setting it changes nothing on the hosted panel.
    ''' </summary>
    Public Property Document() As Grasshopper.Kernel.GH_Document
        Get
            Return Me.m_doc
        End Get
        Set(ByVal value As Grasshopper.Kernel.GH_Document)
            Me.m_doc = value
        End Set
    End Property
End Class

Public Class GH_Index

    Public Sub New()
    End Sub

    Public Sub New(ByVal container_index As Integer, ByVal obj_index As Integer)
        Me.Container = container_index
        Me.Object = obj_index
    End Sub

    ''' <summary>
    ''' -1 marks an index as unset; the parameterless constructor leaves both parts at -1.
    ''' </summary>
    Private m_container As Integer = -1
    Private m_object As Integer = -1

    Public Property Container() As Integer
        Get
            Return m_container
        End Get
        Set(ByVal value As Integer)
            m_container = value
        End Set
    End Property

    Public Property [Object]() As Integer
        Get
            Return m_object
        End Get
        Set(ByVal value As Integer)
            m_object = value
        End Set
    End Property
End Class


End Namespace
