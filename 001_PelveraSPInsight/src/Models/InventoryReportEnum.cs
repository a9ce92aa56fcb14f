/*
 * Inventory reports numbered 0 to 3; adding 113 gives the AllReportsEnum value.
 */
namespace Pelvera.SPInsight.Models
{
    public enum InventoryReportEnum
    {
        ListInventory = 0,
        ListItemInventory = 1,
        SiteCollectionInventory = 2,
        SiteInventory = 3
    }
}
