' Splits an incoming data tree into its branches, sending the branch at each path index to the
' output with the same index. The single input is read as a whole tree, and SolveInstance does all
' its work in the first iteration. In that iteration it reads the input's volatile data directly
' and appends each branch, with its path, to an output's volatile data. Outputs are variable: the
' variable-parameter members allow only the output side to change. ConstructVariable makes each
' new output, and ParametersModified renumbers all outputs so nicknames, names and descriptions
' follow position.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.CanvasStateHandlers
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Geometry
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization
Imports Grasshopper.Plugin.Serialization
Imports Microsoft.Win32

Namespace Grasshopper.Kernel.Components

	Public Class EH_ExplodeTreeComponent
		Inherits EH_Component
		Implements IEH_VarParamComponent

#Region " Constructor "

		Public Sub New()

			MyBase.New("Explode Tree", "BANG!", "Extract all the branches from a tree", "Logic", "Tree")

		End Sub

#End Region

#Region " IO Management "

		Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)

			pManager.Register_GenericParam("Tree", "T", "Data tree to explode", False)
			' The tree is consumed as a whole; SolveInstance reads it from the parameter's
			' VolatileData rather than item by item through DA.
			pManager(0).Access = EH_ParamAccess.tree

		End Sub

		Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)

			pManager.Register_GenericParam("Branch 1", "1", "First branch in tree")
			pManager.Register_GenericParam("Branch 2", "2", "Second branch in tree")

			'The extract list components name nicknames should be immutable
			pManager(0).MutableNickName = False
			pManager(1).MutableNickName = False

		End Sub

#End Region

#Region " Component Identity "

		Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
			Get

				Return My.Resources.Custom_24x24_ExplodeTree

			End Get
		End Property

		Public Overrides ReadOnly Property ComponentGuid() As System.Guid
			Get

				Return New Guid("{8A470A35-D673-4779-A65E-BA95765E59E4}")

			End Get
		End Property

#End Region

#Region " Solution Handling "

		Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)

			DA.DisableGapLogic()

			' The whole tree is handled in the first pass; returning on later iterations keeps
			' branches from being appended to the outputs more than once.
			If (DA.Iteration > 0) Then Return

			Dim _tree As EH_Structure(Of IEH_Goo) = Params.Input.Item(0).VolatileData
			If _tree Is Nothing Then Return
			If _tree.IsEmpty Then Return

			' Extra branches are reported but not output: with 7 paths and 5 outputs, branches 0
			' to 4 go out and branches 5 and 6 are dropped.
			If _tree.PathCount > Params.Output.Count Then
				AddRuntimeMessage(EH_RuntimeMessageLevel.Warning, "Tree contains more branches than this component has output parameters.")
			End If

			For p As Integer = 0 To Params.Output.Count - 1

				'Bail out
				If p = _tree.PathCount Then Return

				Dim _output As EH_Structure(Of IEH_Goo) = Params.Output.Item(p).VolatileData
				' Output p receives branch p under its original path, so the source tree's path is
				' kept rather than reset.
				_output.AppendRange(_tree.Branches(p), _tree.Path(p))

			Next p

		End Sub

#End Region

#Region " Variable Management "

		Public ReadOnly Property IsInputVariable() As Boolean Implements IEH_VarParamComponent.IsInputVariable
			Get
				Return False
			End Get
		End Property

		Public ReadOnly Property IsOutputVariable() As Boolean Implements IEH_VarParamComponent.IsOutputVariable
			Get
				Return True
			End Get
		End Property

		Public Function IsVariableParam(ByVal e As Kernel.EH_VarParamEventArgs) As Boolean Implements IEH_VarParamComponent.IsVariableParam

			' Only outputs may be added or removed; the single tree input is fixed.
			If e.Side = EH_VarParamSide.Input Then Return False
			Return True

		End Function

		Public Function ConstructVariable(ByVal e As Kernel.EH_VarParamEventArgs) As Kernel.IEH_Param Implements IEH_VarParamComponent.ConstructVariable

			Dim _param As New Param_GenericObject
			' New outputs are nicknamed by one-based position, so an output created at index 2 is
			' called 3; ParametersModified uses the same scheme, so the two agree.
			_param.NickName = (e.Index + 1).ToString
			_param.MutableNickName = False
			Return _param

		End Function

		Public Sub ManagerConstructed(ByVal side As Kernel.EH_VarParamSide, ByVal manager As GUI.EH_VariableParameterManager) Implements IEH_VarParamComponent.ManagerConstructed

		End Sub

		Public Sub ParametersModified(ByVal side As Kernel.EH_VarParamSide) Implements IEH_VarParamComponent.ParametersModified

			' Renumbers every output from its current position after a change, so removing output
			' 2 of 4 turns the old 3 and 4 into 2 and 3, with matching names and descriptions.
			If side = EH_VarParamSide.Output Then

				For i As Integer = 0 To Params.Output.Count - 1

					Dim p As IEH_Param = Params.Output.Item(i)
					p.MutableNickName = False
					p.NickName = (i + 1).ToString
					p.Name = String.Format("Branch {0}", p.NickName)

					Select Case i
						Case 0
							Params.Output.Item(i).Description = "First branch in tree"
						Case 1
							Params.Output.Item(i).Description = "Second branch in tree"
						Case 2
							Params.Output.Item(i).Description = "Third branch in tree"
						Case 3
							Params.Output.Item(i).Description = "Fourth branch in tree"
						Case 4
							Params.Output.Item(i).Description = "Fifth branch in tree"
						Case 5
							Params.Output.Item(i).Description = "Sixth branch in tree"
						Case 6
							Params.Output.Item(i).Description = "Seventh branch in tree"
						Case 7
							Params.Output.Item(i).Description = "Eighth branch in tree"
						Case 8
							Params.Output.Item(i).Description = "Ninth branch in tree"
						Case 9
							Params.Output.Item(i).Description = "Tenth branch in tree"
						' Positions past the tenth fall back to a generic wording; index 11 gets
						' nickname 12 and the description Branch number 12.
						Case Else
							Params.Output.Item(i).Description = String.Format("Branch number {0}", p.NickName)
					End Select

				Next i

			End If

		End Sub

#End Region

	End Class

End Namespace
