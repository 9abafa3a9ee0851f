/*
 * Adds a public way to signal a Reset change, telling bound controls to reload every item.
 */
using Eto.Forms;
using System.Collections.Specialized;

namespace Commands.Commands.Layouts;

internal class LayoutCollection : FilterCollection<Layout>
{
    public void SetCollectionChanged()
    {
        OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
    }
}
