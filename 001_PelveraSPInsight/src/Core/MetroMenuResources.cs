using System.Windows.Media;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// The side menu's icons (MetroMenu hands them to each MetroMenuItem as its image and
    /// indicator). The icons' drawings are not in the repository: each name holds the same blank
    /// placeholder shape.
    /// </summary>
    public class MetroMenuResources
    {
        public static class Logo
        {
            private static Geometry Placeholder()
            {
                Geometry geometry = Geometry.Parse("M0,0 L16,0 L16,16 L0,16 Z");
                geometry.Freeze();
                return geometry;
            }

            public static readonly Geometry ADSettings = Placeholder();
            public static readonly Geometry AboutInfo = Placeholder();
            public static readonly Geometry Agent = Placeholder();
            public static readonly Geometry Audit = Placeholder();
            public static readonly Geometry AuditSettings = Placeholder();
            public static readonly Geometry CompareSettings = Placeholder();
            public static readonly Geometry Configuration = Placeholder();
            public static readonly Geometry Connect = Placeholder();
            public static readonly Geometry DashBoard = Placeholder();
            public static readonly Geometry Domain = Placeholder();
            public static readonly Geometry FarmSettings = Placeholder();
            public static readonly Geometry Help = Placeholder();
            public static readonly Geometry Histories = Placeholder();
            public static readonly Geometry HomeNew = Placeholder();
            public static readonly Geometry IISSettings = Placeholder();
            public static readonly Geometry Inventory = Placeholder();
            public static readonly Geometry InventorySettings = Placeholder();
            public static readonly Geometry NotificationPanel = Placeholder();
            public static readonly Geometry Policy = Placeholder();
            public static readonly Geometry ProfileSettings = Placeholder();
            public static readonly Geometry ReportSettings = Placeholder();
            public static readonly Geometry ReportsNew = Placeholder();
            public static readonly Geometry Schedule = Placeholder();
            public static readonly Geometry Security = Placeholder();
            public static readonly Geometry Settings = Placeholder();
            public static readonly Geometry SharePointSite = Placeholder();
            public static readonly Geometry Star = Placeholder();
            public static readonly Geometry TaskBoard = Placeholder();
            public static readonly Geometry Usage = Placeholder();
            public static readonly Geometry ViewReports = Placeholder();
            public static readonly Geometry WebApplication = Placeholder();
        }
    }
}
