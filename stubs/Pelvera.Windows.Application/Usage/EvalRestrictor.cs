// Stands in for the maker's Pelvera.Windows.Application.Usage.EvalRestrictor (the evaluation copy's export limit).
// Part of the licence restriction: it stays in force; nothing here lifts it.
namespace Pelvera.Windows.Application.Usage
{
    public static partial class EvalRestrictor
    {
        /// <summary>Number of items an evaluation copy may export to the file system.</summary>
        public const int MaximumAllowedFilesCount = 100;

        /// <summary>File in which the evaluation's export count is kept.</summary>
        public static string EvalRestrictFile { get; set; }
    }
}
