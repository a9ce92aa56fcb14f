namespace Pelvera.SPInsight.Core
{
   public class SiteViewModel
    {
       public SiteViewModel()
       {

       }
    }
}
