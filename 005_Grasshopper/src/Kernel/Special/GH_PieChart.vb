' Acts as an output parameter of text items that turns its collected data into pie chart data
' sets. After volatile data is collected, each branch of the data tree becomes one
' GH_PieChartDataSet holding the numeric values from that branch, and DataSets exposes the list.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
  Public Class GH_PieChart
    Inherits GH_Param(Of GH_String)

    ''' <summary>
    ''' Stays Nothing until data has been collected for the first time, then is replaced with a new
    ''' list on each collection.
    ''' </summary>
    Private m_dataSets As List(Of GH_PieChartDataSet)

#Region "Properties"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{16d42270-6470-40b4-8c6b-e77ccbfd165b}")
      End Get
    End Property
    Public Overrides Sub CreateAttributes()
      MyBase.CreateAttributes()
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.output
      End Get
    End Property

#End Region

    Public ReadOnly Property DataSets As List(Of GH_PieChartDataSet)
      Get
        Return Me.m_dataSets
      End Get
    End Property

    Protected Overrides Sub OnVolatileDataCollected()

      ' Reset the list of data
      Me.m_dataSets = New List(Of GH_PieChartDataSet)

      ' Each path produces one data set, in the order the tree lists its paths, so an empty branch
      ' still adds an empty set.
      For Each dataPaths As GH_Path In Me.VolatileData.Paths
        Dim gooList As List(Of IGH_Goo) = Me.VolatileData.Branch(dataPaths)

        Dim dataValues As New List(Of Double)

        For Each g As IGH_Goo In gooList
          Dim gd As GH_Number = Nothing
          ' Items that fail numeric conversion are skipped without notice, so a branch of three
          ' items with one that cannot be converted gives a set of two values.
          If GH_Convert.ToGHNumber(g, GH_Conversion.Both, gd) Then
            dataValues.Add(gd.Value)
          End If
        Next
        Me.m_dataSets.Add(New GH_PieChartDataSet(dataValues))

      Next

    End Sub
  End Class
End Namespace
