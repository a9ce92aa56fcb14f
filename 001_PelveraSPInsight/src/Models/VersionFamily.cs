/*
 * Two SharePoint version families with the explicit values 10 and 15.
 */
namespace Pelvera.SPInsight.Models
{
    public enum VersionFamily
    {
        SharePoint2010 = 10,
        SharePoint2013 = 15
    }
}
