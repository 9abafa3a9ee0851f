Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace BooleanOperators
    ''' <summary>
    ''' Component_BooleanMajorityVote offers a Majority Vote mechanism to calculate
    ''' a single predominant value between three booleans.
    ''' </summary>
    Public Class Component_BooleanMajorityVote
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_BooleanMajorityVote class, nested 
        ''' in the MathComponents.BooleanOperators namespace.
        ''' </summary>
        Public Sub New()
            ' "Gate Majority" appears in the Math tab, Boolean panel, with "Vote" as the canvas
            ' nickname.
            MyBase.New("Gate Majority", "Vote", "Calculates the majority vote among three booleans.", "Math", "Boolean")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' The three inputs are read by index 0, 1 and 2 in SolveInstance, so this order must
            ' hold.
            pManager.Register_BooleanParam("A", "A", "First boolean")
            pManager.Register_BooleanParam("B", "B", "Second boolean")
            pManager.Register_BooleanParam("C", "C", "Third boolean")
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_BooleanParam("Result", "R", "Average value")
        End Sub

#End Region

#Region "Boolean Properties"

        ''' <summary>
        ''' Component_BooleanMajorityVote Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                ' Exposure values are flags, so tertiary and obscure are combined with Or.
                Return GH_Exposure.tertiary Or GH_Exposure.obscure
            End Get
        End Property

        ''' <summary>
        ''' Component_BooleanMajorityVote Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_TernaryMajorityVote
            End Get
        End Property

        ''' <summary>
        ''' Component_BooleanMajorityVote ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions identify this component type by this GUID, so it must stay
                ' fixed.
                Return New System.Guid("{78669F9C-4FEA-44fd-AB12-2A69EEEC58DE}")
            End Get
        End Property

#End Region

#Region "Solver"

        ''' <summary>
        ''' All three inputs must have data. Any missing one returns before SetData, and the output
        ''' stays empty.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim bFirst As GH_Boolean = Nothing
            Dim bSecond As GH_Boolean = Nothing
            Dim bThird As GH_Boolean = Nothing

            If (DA.GetData(0, bFirst) = False) Then
                Return
            End If

            If (DA.GetData(1, bSecond) = False) Then
                Return
            End If

            If (DA.GetData(2, bThird) = False) Then
                Return
            End If

            ' Each pair term is True when both of its inputs are True, so the result is True when
            ' at least two of three are True. Here = binds tighter than Or and applies only to the
            ' last term, and comparing a Boolean with True gives the same value. True, False, True
            ' gives True; True, False, False gives False.
            If (bFirst.Value And bSecond.Value) Or (bFirst.Value And bThird.Value) Or (bSecond.Value And bThird.Value) = True Then
                DA.SetData(0, True)
            Else
                DA.SetData(0, False)
            End If
        End Sub

#End Region
    End Class
End Namespace
