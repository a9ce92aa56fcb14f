namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// The form's name, the file name of its Url without the extension ("DispForm" for
    /// ".../Forms/DispForm.aspx"). Taken from Url, so it is not stored.
    /// </summary>
    public partial class ListForm
    {
        public string Name
        {
            get
            {
                if (Url == null)
                    return null;
                string file = Url.Substring(Url.LastIndexOf('/') + 1);
                int dot = file.LastIndexOf('.');
                return dot < 0 ? file : file.Substring(0, dot);
            }
        }
    }
}
