namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// The named source a result page's search box (ViewResult.reportSearchBox) holds as its ItemsSource.
    /// </summary>
    public class DataSource
    {
        public string Name { get; set; }
    }
}
