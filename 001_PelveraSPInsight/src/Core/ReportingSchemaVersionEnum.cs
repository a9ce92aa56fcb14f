namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// The SharePoint version whose report schema a job's rows follow; the result view picks the
    /// view type of the report by it. The newer schema comes first, so it is the default value.
    /// </summary>
    public enum ReportingSchemaVersionEnum
    {
        V2010,
        V2007
    }
}
