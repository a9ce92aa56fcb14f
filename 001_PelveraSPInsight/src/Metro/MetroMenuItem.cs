/*
 * Pairs an image string with a name string for one item.
 */
namespace Pelvera.SPInsight.Metro
{
     class MetroMenuItem
    {
        public string Image { get; set; }
        public string Name { get; set; }
    }
}
