// The key of a compared list (defined nowhere in the first commit; the trackers name it
// ListProperty, CompareData.ListProperty, TrackerTypes.ListProperty, TrackerHelper.ListProperty and
// CompareHelper.ListKey): its ID when both sides come from one agent, its title and parent web URL
// otherwise. Two keys are equal when all three
// values are, so a HashSet of keys holds each list once.
namespace Pelvera.SPInsight.Compare
{
    public class ListProperty
    {
        public string Id { get; set; }

        public string Title { get; set; }

        public string Url { get; set; }

        public override bool Equals(object obj)
        {
            ListProperty other = obj as ListProperty;
            return other != null && other.Id == Id && other.Title == Title && other.Url == Url;
        }

        public override int GetHashCode()
        {
            return ((Id ?? string.Empty) + "|" + (Title ?? string.Empty) + "|" + (Url ?? string.Empty)).GetHashCode();
        }
    }
}
