// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Rhino.Geometry;

namespace Commands.Commands.GlobalEdgeContinuity
{
	/// <summary>
	/// Bit flags: Both is 3, so Labels and Graphs each test true against it. There is no member for
	/// 0.
	/// </summary>
	[Flags]
	enum ConduitItems
	{
		Labels = 1,
		Graphs = 2,
		Both = Labels + Graphs
	}
	/// <summary>
	/// Starting at -1 makes the implicit values line up with the names: G0 is 0, G1 is 1 and G2 is
	/// 2.
	/// </summary>
	enum ContinuityType
	{
		None = -1,
		G0,
		G1,
		G2
	}

	interface IEvaluationSource
	{
		EvaluationSettingsProfile Settings { get; }

		bool UserEditable { get; }
		bool CanEdit(string propertyName);

		bool HasInput { get; }

		/// <summary>
		/// Load face details from the document.
		/// </summary>
		/// <param name="requested">The requested faces/objects.</param>
		/// <param name="primary">The primary face/brep.</param>
		/// <param name="neighbours">The neighbouring faces/breps.</param>
		/// <returns>True if successful; otherwise false</returns>
		bool TryLoadFaces(IList<Guid> requested, out List<BrepFace> primary, out List<BrepFace> neighbours);
	}

	interface IGECDataProvider : IConditionallyEditableProperty, INotifyPropertyChanged, IDisposable
	{
		void NotifyGECViewModelChanged(GlobalEdgeContinuityViewModel viewModel);

		Brep Face { get; }

		IList<Brep> SurroundingBrepFaces { get; }

		EvaluationSettingsProfile Profile { get; }
		event EventHandler UpdateRequired;
	}
}
