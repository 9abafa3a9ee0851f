/*
 * Keeps one GButton per entry in the view model's Constraints collection and registers each with
 * the document's view user interface. The constructor subscribes to collection changes and runs
 * one Reset pass so that existing constraints get buttons at once. Each change compares the active
 * buttons with the collection using ObjRefContinuityComparer, removing stale buttons before adding
 * new ones. Dispose unsubscribes and removes every button.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Rhino.Runtime.Notifications;

namespace Commands.Commands.Patch
{
    // ReSharper disable once InconsistentNaming
    internal class GButtonView : IDisposable
    {
        /// <summary>
        /// Mirrors what has been added to ViewUserInterface, and each diff is computed against it.
        /// </summary>
        private readonly List<GButton> _activeButtons = new List<GButton>();

        public GButtonView(PatchViewModel viewModel)
        {
            ViewModel = viewModel;
            ViewModel.Constraints.CollectionChanged += OnConstraintsCollectionChanged;
            // A synthetic Reset event runs the same diff, so buttons exist before any real change
            // arrives.
            OnConstraintsCollectionChanged(viewModel.Constraints, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }

        private void OnConstraintsCollectionChanged(object sender,
                                                    NotifyCollectionChangedEventArgs args)
        {
            // Without a document, nothing is synced and the existing buttons stay as they were.
            if (ViewModel.Document is null)
            {
                return;
            }

            var redraw = ViewModel.Document.Views.RedrawEnabled;
            var redrawPause = false;
            // Redraw is paused only above 30 constraints and only if it was enabled, so the
            // finally block re-enables only what this call turned off.
            if (sender is TrulyObservableOrderedSet<ObjRefContinuity> { Count: > 30 })
            {
                if (redraw)
                {
                    redrawPause = true;
                    ViewModel.Document.Views.RedrawEnabled = false;
                }
            }

            try
            {
                if (sender is TrulyObservableOrderedSet<ObjRefContinuity> collection)
                {
                    var buttonsToRemove = new List<GButton>();
                    var buttonsToAdd = new List<ObjRefContinuity>();

                    var cmp = new ObjRefContinuityComparer();

                    // Both diffs are collected into lists first, so _activeButtons is not modified
                    // while the queries enumerate it.
                    foreach (GButton button in _activeButtons.Where(ab =>
                                                                        !collection.Contains(ab.Item, cmp)))
                    {
                        buttonsToRemove.Add(button);
                    }

                    // Each item scans every active button; for example, 40 constraints with 40
                    // buttons make up to 1600 comparisons.
                    foreach (ObjRefContinuity item in collection
                        .Where(orc => !_activeButtons.Select(ab => ab.Item).Contains(orc, cmp)))
                    {
                        buttonsToAdd.Add(item);
                    }

                    foreach (GButton button in buttonsToRemove)
                    {
                        ViewModel.Document.ViewUserInterface.Remove(button);
                        _activeButtons.Remove(button);
                    }

                    foreach (ObjRefContinuity objRefContinuity in buttonsToAdd)
                    {
                        // The last argument is true only when the command runs in Scripted mode.
                        var gButton = new GButton(objRefContinuity, ViewModel,
                                                  ViewModel.Mode == Rhino.Commands.RunMode.Scripted);
                        _activeButtons.Add(gButton);
                        ViewModel.Document.ViewUserInterface.Add(gButton);
                    }
                }
            }
            finally
            {
                if (redrawPause)
                {
                    ViewModel.Document.Views.RedrawEnabled = true;
                }
            }
        }

        public PatchViewModel ViewModel { get; }

        public void Dispose()
        {
            ViewModel.Constraints.CollectionChanged -= OnConstraintsCollectionChanged;
            // With no document, nothing is removed from the interface, but the list is still
            // cleared.
            ViewModel.Document?.ViewUserInterface.Remove(_activeButtons);
            _activeButtons.Clear();
        }
    }
}
