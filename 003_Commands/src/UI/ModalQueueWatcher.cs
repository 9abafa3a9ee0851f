/*
 * Shows each notification that has a ShowEventId as a modal dialog, one at a time, and remembers
 * the ids already shown so none of them is shown twice. All work runs in one collection-changed
 * handler that must fire on the thread that built the watcher. While a dialog is open, a second
 * handler closes it when a different notification moves to the front of the queue.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Rhino.Runtime;
using Rhino.Runtime.Notifications;
using Rhino.UI;

namespace Commands.UI {
    public class ModalQueueWatcher {
        /// <summary>
        /// Guards against re-entry, since ShowModal keeps pumping events and collection changes
        /// during that time would call the handler again.
        /// </summary>
        private bool isBusy = false;
        private static int _mainThreadId;
        private List<Notification> GetModalNotifications( IEnumerable<Notification> collection ) {
            // Returns pending notifications in collection order; ones without a ShowEventId are
            // never shown as modals.
            return collection.Where( x => x.ShowEventId != null && !_showEventIds.Contains( x.ShowEventId.Value ) ).ToList();
            }

        private HashSet<Guid> _showEventIds = new HashSet<Guid>();

        public ModalQueueWatcher( TrulyObservableOrderedSet<Notification> collection ) {
            _mainThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;

            NotifyCollectionChangedEventHandler handler;

        handler = new NotifyCollectionChangedEventHandler(( sender, e ) => {
          if (System.Threading.Thread.CurrentThread.ManagedThreadId != _mainThreadId) {
            throw new InvalidOperationException(string.Format("Notifications must be accessed from the main thread. It was accessed from thread id {0}", System.Threading.Thread.CurrentThread.ManagedThreadId));
          }
          if (isBusy)
            return;
          isBusy = true;
          List<Notification> notifications;
          // Rebuilds the list on each pass, so notifications added while a dialog was open are
          // handled before the loop ends.
          while ((notifications = GetModalNotifications(collection)).Count > 0) {
            Rhino.UI.Dialogs.KillSplash();
            var modal = new NotificationModal(notifications.First(), true);
            bool modalClosedDueToReshuffle = false;
            var showEventId = modal.Notification.ShowEventId.Value;
            var handler2 = new NotifyCollectionChangedEventHandler((eventSender, eventArgs) => {
              // Close modal if collection gets reshuffled (something different will be shown)
              var newModals = GetModalNotifications(collection);
              if (!Equals(newModals.FirstOrDefault(), modal.Notification)) {
                // If the notification on display is still pending but no longer first, its id is
                // left unrecorded, so a later pass shows it again.
                modalClosedDueToReshuffle = newModals.Contains(modal.Notification);
                modal.SilentClose();
              }
            });
            collection.CollectionChanged += handler2;
            UnsafeNativeMethods.CRhinoApp_WM_CANCELMODE();
            modal.ShowModal(Eto.Forms.Application.Instance.Platform.IsMac ? (Eto.Forms.Control)null : RhinoEtoApp.MainWindow);
            collection.CollectionChanged -= handler2;
            if (!modalClosedDueToReshuffle)
              _showEventIds.Add(showEventId);
          }
          isBusy = false;
        });
            
            collection.CollectionChanged += handler;
            // The call with a Reset argument runs the handler straight away, so notifications
            // already in the collection are shown without waiting for a change.
            handler(collection, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }
    }
}
