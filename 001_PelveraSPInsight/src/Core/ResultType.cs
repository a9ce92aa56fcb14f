/*
 * Tells viewing a result apart from exporting it, with the values fixed at 0 and 1.
 */
namespace Pelvera.SPInsight.Core
{
    public enum ResultType
    {
        View = 0,
        Export = 1
    }
}
