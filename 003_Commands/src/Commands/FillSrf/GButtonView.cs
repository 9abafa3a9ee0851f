/*
 * Keeps one GButton per constraint in the view model. On every change it diffs the constraint set
 * against the live buttons. The constructor subscribes and runs a Reset pass, so existing
 * constraints get buttons at once.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Rhino.Display;
using Rhino.Runtime.Notifications;

namespace Commands.Commands.FillSrf
{
	internal class GButtonView : IDisposable
	{
		readonly List<GButton> _activeButtons = new List<GButton>();

		public GButtonView(FillSrfViewModel viewModel)
		{
			ViewModel = viewModel;
			ViewModel.Constraints.CollectionChanged += OnConstraintsCollectionChanged;
			OnConstraintsCollectionChanged(viewModel.Constraints, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
		}

		void OnConstraintsCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
		{
			// Redraw stays off while buttons change, and the finally block turns it back on. This
			// includes the early return when the sender is not the constraint set.
			try
			{
				if (ViewModel.Document != null)
					ViewModel.Document.Views.RedrawEnabled = false;
				var collection = sender as TrulyObservableOrderedSet<ObjRefContinuity>;
				if (collection is null) return;
				var buttonsToRemove = new List<GButton>();
				var constraintsToAdd = new List<ObjRefContinuity>();
				var cmp = new ObjRefContinuityComparer();
				// Matching uses ObjRefContinuityComparer, so a constraint keeps its button while
				// an equal entry remains. Unmatched buttons are disabled and dropped; unmatched
				// constraints get new ones.
				foreach (var button in _activeButtons.Where(ab => !collection.Contains(ab.Item, cmp)))
					buttonsToRemove.Add(button);
				foreach (var constraint in collection.Where(orc => !_activeButtons.Select(ab => ab.Item).Contains(orc, cmp)))
					constraintsToAdd.Add(constraint);
				foreach (var button in buttonsToRemove)
				{
					button.Enabled = false;
					_activeButtons.Remove(button);
				}
				foreach (var constraint in constraintsToAdd)
					_activeButtons.Add(new GButton(constraint, ViewModel, ViewModel.Mode == Rhino.Commands.RunMode.Scripted));
			}
			finally {
				if (ViewModel.Document != null)
					ViewModel.Document.Views.RedrawEnabled = true;
			}
		}

		public void Dispose()
		{
			// Buttons are disabled as well as dropped, the same way the change handler treats
			// removed constraints.
			foreach (var button in _activeButtons)
				button.Enabled = false;
			_activeButtons.Clear();
		}

		public FillSrfViewModel ViewModel { get; }

	}
}
