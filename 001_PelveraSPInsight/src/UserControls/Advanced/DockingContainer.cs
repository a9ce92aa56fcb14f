/*
 * Delegate types for expand and collapse events, covering the before and after phase of each, and
 * each passing its own event-args type.
 */
namespace Pelvera.SPInsight.UserControls.Advanced
{
    public delegate void ExpandingEventHandler(object sender, ExpandingEventArgs e);
    public delegate void ExpandedEventHandler(object sender, ExpandedEventArgs e);
    public delegate void CollapsingEventHandler(object sender, CollapsingEventArgs e);
    public delegate void CollapsedEventHandler(object sender, CollapsedEventArgs e);
}
