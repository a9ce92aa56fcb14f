/*
 * Declares an empty class with no fields, properties or methods.
 */
namespace Pelvera.SPInsight.Core
{
    public class VisualData
    {
    }
}
