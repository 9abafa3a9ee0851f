/*
 * Presents a collection of notifications as a sortable three-column grid, or as a placeholder
 * message when the collection is empty. The grid is bound to the collection, and it listens for
 * CollectionChanged, only while the panel is loaded. Each change swaps Content between the two
 * prebuilt layouts. A header click toggles that column's descending flag and sorts the shared
 * collection itself, not only the view. A double-click or the Details button opens the modal of
 * the chosen notification, and F1 opens the notifications help page.
 */
using System;
using System.Globalization;
using System.Text;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Runtime.Notifications;
using Rhino.UI;
using Rhino.UI.Controls;
using Notification = Rhino.Runtime.Notifications.Notification;
using Binding = Eto.Forms.Binding;
using Color = System.Drawing.Color;

namespace Commands.UI
{
  public class NotificationsGridView : Panel
  {
    Control _emptyContent;
    Control _gridViewContent;
    GridView _grid;

    /// <summary>
    /// This collection is shared with other holders and is reordered in place by header clicks.
    /// </summary>
    TrulyObservableOrderedSet<Notification> _collection;
    /// <summary>
    /// On unload the grid is unbound and the handler removed, so a hidden panel stops tracking the
    /// collection. OnLoad restores both on the next load.
    /// </summary>
    protected override void OnUnLoad(EventArgs e)
    {
      _grid.DataStore = null;
      _collection.CollectionChanged -= OnCollectionChanged;
      base.OnUnLoad(e);
    }

    protected override void OnLoad(EventArgs e)
    {
      _grid.DataStore = _collection;
      _collection.CollectionChanged += OnCollectionChanged;
      base.OnLoad(e);
    }

    public NotificationsGridView(TrulyObservableOrderedSet<Notification> collection)
    {
      {
        _collection = collection;
        _grid = new GridView
        {
          GridLines = GridLines.None,
          AllowMultipleSelection = false,
          AllowColumnReordering = false,
          RowHeight = 24,
        };

        var severityColumn = new GridColumn
        {
          DataCell = new ImageViewCell
          {
            ImageInterpolation = ImageInterpolation.High,
            Binding = Binding.Property<Notification, Notification.Severity>(n => n.SeverityLevel).Convert<Image>(r =>
            {
              // Any failure while looking up the icon yields null, which leaves that cell without
              // an image.
              try
              {
                var image = string.Empty;
                switch (r)
                {
                  case Notification.Severity.Debug:
                    image = "debug";
                    break;
                  case Notification.Severity.Info:
                    image = "info";
                    break;
                  case Notification.Severity.Warning:
                    image = "warning";
                    break;
                  case Notification.Severity.Serious:
                    image = "serious";
                    break;
                  case Notification.Severity.Critical:
                    image = "critical";
                    break;
                  default:
                    image = "info";
                    break;
                }
                return Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet($"Rhino.UI.Resources.{image}128_128.png");
              }
              catch { }
              return null;
            })
          },
          HeaderText = Localization.LocalizeString("Severity", 1297),
          Resizable = false,
          Editable = false,
          Sortable = true
        };
        _grid.Columns.Add(severityColumn);

        var dateColumn = new GridColumn
        {
          DataCell = new TextBoxCell { Binding = Binding.Property<Notification, DateTime>(n => n.DateUpdated).Convert(r => string.Format(CultureInfo.CurrentCulture, "{0:g} ", r.ToLocalTime())) },
          HeaderText = Localization.LocalizeString("Date", 1298),
          Resizable = false,
          Editable = false,
          Sortable = true
        };
        _grid.Columns.Add(dateColumn);

        var titleColumn = new GridColumn
        {
          DataCell = new TextBoxCell { Binding = Binding.Property<Notification, string>(r => r.Description) },
          HeaderText = Localization.LocalizeString("Description", 1299),
          Resizable = false,
          Editable = false,
          Sortable = true
        };
        _grid.Columns.Add(titleColumn);

        // The Details button starts disabled and is enabled only while a row is selected; see
        // SelectedRowsChanged.
        var detailsButton = new Button
        {
          Text = Localization.LocalizeString("Details", 1300),
          Enabled = false
        };

        detailsButton.Click += (sender, e) =>
        {
          if (_grid.SelectedItem != null)
            ((Notification)_grid.SelectedItem).ShowModal();
        };

        _grid.CellDoubleClick += (sender, e) =>
        {
          // Double-clicks that do not land on a row have no item and are ignored.
          if (e == null || e.Item == null)
            return;
          ((Notification)e.Item).ShowModal();
        };

        _grid.SelectedRowsChanged += (sender, e) =>
        {
          detailsButton.Enabled = _grid.SelectedItem != null;
        };

        _grid.ColumnHeaderClick += (sender, e) =>
        {
          // Each column keeps its own flag in Properties. The first click stores true (descending)
          // and later clicks alternate, so clicking Date twice sorts newest-first and then
          // oldest-first, assuming the ordering is chronological.
          e.Column.Properties["SortDesc"] = (!e.Column.Properties.ContainsKey("SortDesc") || !(bool) e.Column.Properties["SortDesc"]);
          // Columns are matched against the three instances created above. A header that matches
          // none of them only toggles its flag.
          if (e.Column.Equals(severityColumn))
          {
            collection.Sort((Notification n) => n.SeverityLevel, (bool) e.Column.Properties["SortDesc"]);
          }
          else if (e.Column.Equals(dateColumn))
          {
            collection.Sort((Notification n) => n.DateUpdated, (bool) e.Column.Properties["SortDesc"]);
          }
          else if (e.Column.Equals(titleColumn))
          {
            collection.Sort((Notification n) => n.Description, (bool) e.Column.Properties["SortDesc"]);
          }
        };
        _grid.KeyDown += (sender, e) =>
        {
          if (e.IsKeyDown(Keys.F1))
          {
            e.Handled = true;
            RhinoHelp.Show("commands/notifications.htm");
          }
        };


        // The grid takes all spare height, and the null spacer pushes the Details button to the
        // right edge.
        _gridViewContent = new StackLayout
        {
          Orientation = Orientation.Vertical,
          Padding = new Padding(0),
          Spacing = 0,
          HorizontalContentAlignment = HorizontalAlignment.Stretch,
          Items =
          {
            new StackLayoutItem(_grid, true),
            new StackLayout
            {
              Spacing = 10,
              Padding = new Padding(14),
              Orientation = Orientation.Horizontal,
              VerticalContentAlignment = VerticalAlignment.Bottom,
              Items =
              {
                null,
                detailsButton
              }
            }
          }
        };
      }
      _emptyContent = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Padding = new Padding(60),
        Spacing = 0,
        HorizontalContentAlignment = HorizontalAlignment.Center,
        Items =
        {
          Localization.LocalizeString("There are no notifications at this time.", 1301)
        }
      };

      // This picks the initial layout from the current count, and OnCollectionChanged keeps it in
      // step after load. With zero notifications the placeholder text is shown.
      Content = (collection.Count > 0 ? _gridViewContent : _emptyContent);
    }

    void OnCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
    {
      Content = (_collection.Count > 0 ? _gridViewContent : _emptyContent);
    }
  }
}
