namespace Pelvera.SPInsight.Core.API
{
    using System.Data;

    /// <summary>The data the program hands to the exporter outside a job: the custom fields table of a custom-field export.</summary>
    public static class API
    {
        public static DataTable ListCustomFields { get; set; } = new DataTable("CustomFields");
    }
}
