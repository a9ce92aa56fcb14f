/*
 * Abstract base for file exporters that declares only a protected constructor.
 */
namespace Pelvera.Enterprise.Services.Exporting
{
    public abstract class FileExporterBase
    {
        #region Constructors

        protected FileExporterBase()
        {

        }

        #endregion
    }
}
