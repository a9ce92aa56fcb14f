namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// The address a compared list's row shows as its tooltip.
    /// </summary>
    public class UrlInfo<T>
    {
        public UrlInfo(T url)
        {
            Url = url;
        }

        public T Url { get; private set; }
    }
}
