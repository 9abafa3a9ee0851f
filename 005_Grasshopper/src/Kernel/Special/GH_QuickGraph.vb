' Acts as an output parameter of numbers that prepares data for a quick graph display drawn by
' GH_QuickGraphAttributes. Once volatile data is collected, each branch becomes a
' GH_QuickGraphBundle holding its values, the branch minimum and maximum, and a count, with the
' values optionally sorted by SortOrder. The same pass also tracks the minimum and maximum across
' all branches, exposed as Minimum and Maximum. If no data arrived, the default value is appended
' first, so at least one bundle exists. SortOrder is only applied during that pass, and none of
' this state is serialized.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
    Public Class GH_QuickGraph
        Inherits GH_Param(Of GH_Number)

#Region "Properties"
        Protected Overrides Function InstantiateT() As GH_Number
            ' Number instances created for this parameter start at zero.
            Return New GH_Number(0.0)
        End Function

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("5FF62EBA-C3D2-4d01-935C-DB719F2059B1")
            End Get
        End Property

        Public Overrides Sub CreateAttributes()
            ' Replaces the base attributes entirely with the graph-drawing attributes, without
            ' calling the base method.
            Me.m_attributes = New Attributes.GH_QuickGraphAttributes(Me)
        End Sub

        Public Overrides ReadOnly Property Kind As GH_ParamKind
            Get
                Return GH_ParamKind.output
            End Get
        End Property
#End Region

#Region "Private Fields"
        ''' <summary>
        ''' dont_sort keeps each branch in its input order.
        ''' </summary>
        Private m_sort_order As GH_QuickGraphSortOrder = GH_QuickGraphSortOrder.dont_sort
        Private m_bundles As List(Of GH_QuickGraphBundle) = Nothing
        ''' <summary>
        ''' m_min and m_max are zero before the first collection, and each collection then resets
        ''' them to sentinel values.
        ''' </summary>
        Private m_min As Double = 0.0
        Private m_max As Double = 0.0
#End Region

#Region "Public Interface"
        Public Property SortOrder() As GH_QuickGraphSortOrder
            Get
                Return m_sort_order
            End Get
            Set(ByVal value As GH_QuickGraphSortOrder)
                ' Changing the order does not rebuild anything; the new order takes effect at the
                ' next OnVolatileDataCollected.
                m_sort_order = value
            End Set
        End Property

        <Obsolete("This property has been replaced by a correctly spelled version.")>
        Public ReadOnly Property Mininum() As Double
            Get
                ' Kept as an alias that returns the same value as Minimum.
                Return Minimum
            End Get
        End Property

        Public ReadOnly Property Minimum() As Double
            Get
                Return m_min
            End Get
        End Property
        Public ReadOnly Property Maximum() As Double
            Get
                Return m_max
            End Get
        End Property
        Public ReadOnly Property Bundles() As List(Of GH_QuickGraphBundle)
            Get
                Return Me.m_bundles
            End Get
        End Property
#End Region

#Region "Data Gathering and Graph Generation"
        Protected Overrides Sub CollectVolatileData_FromSources()
            MyBase.CollectVolatileData_FromSources()
        End Sub
        Protected Overrides Sub OnVolatileDataCollected()
            m_bundles = New List(Of GH_QuickGraphBundle)
            ' The sentinels let any real value replace them. If every branch is empty, they
            ' remain, so Minimum ends up greater than Maximum.
            m_min = Double.MaxValue
            m_max = Double.MinValue

            ' Input samples
            If (Me.VolatileDataCount <= 0) Then
                ' With no input the default number is added, so an unconnected graph still gets
                ' one bundle.
                Me.VolatileData.Append(Me.m_default)
            End If

            ' Create bundles containing values
            For Each iPath As GH_Path In Me.VolatileData.Paths

                Dim iBundle As New GH_QuickGraphBundle
                Dim iBranch As List(Of GH_Number) = Me.VolatileData.Branch(iPath)

                Dim i_list As New List(Of Double)
                Dim i_min As Double = Double.MaxValue
                ' Per-branch sentinels work the same way, so an empty branch gives a bundle with
                ' Count 0, Min of Double.MaxValue and Max of Double.MinValue.
                Dim i_max As Double = Double.MinValue
                For Each iNumber As GH_Number In iBranch
                    ' Add values to collection
                    i_list.Add(iNumber.Value)

                    ' Update minimum and maximum from input
                    If (iNumber.Value < m_min) Then m_min = iNumber.Value
                    If (iNumber.Value > m_max) Then m_max = iNumber.Value
                    If (iNumber.Value < i_min) Then i_min = iNumber.Value
                    ' Branches {3, 1} and {5} give overall Minimum 1 and Maximum 5, with bundle
                    ' ranges 1 to 3 and 5 to 5. The range is taken before sorting, so the order
                    ' never affects it.
                    If (iNumber.Value > i_max) Then i_max = iNumber.Value
                Next

                ' Sort values if necessary
                Select Case m_sort_order
                    Case GH_QuickGraphSortOrder.ascending
                        i_list.Sort()
                    Case GH_QuickGraphSortOrder.descending
                        i_list.Sort()
                        ' Descending order sorts ascending and then reverses, so {3, 1, 2} becomes
                        ' {1, 2, 3} and then {3, 2, 1}.
                        i_list.Reverse()
                    Case GH_QuickGraphSortOrder.dont_sort
                        ' Do nothing..
                End Select

                iBundle.List = i_list
                iBundle.Min = i_min
                iBundle.Max = i_max
                ' Count always equals the length of the stored list, including after sorting.
                iBundle.Count = i_list.Count

                m_bundles.Add(iBundle)
            Next

        End Sub
#End Region

#Region "Context menu"
        ''' <summary>
        ''' Adds no menu items of its own and does not call the base, so the graph has no extra menu
        ''' entries.
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)

        End Sub
#End Region

#Region "Serialization"
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            ' Writing only adds base data, so SortOrder is not saved and is back to dont_sort
            ' after reading.
            If (MyBase.Write(writer) = False) Then Return False

            Return True
        End Function

        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            If (MyBase.Read(reader) = False) Then Return False

            Return True
        End Function
#End Region


    End Class
End Namespace
