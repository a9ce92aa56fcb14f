/*
 * Marks a combo box as belonging to the source (0) side or the target (1) side.
 */
namespace Pelvera.SPInsight.Pages
{
    public enum ComboBoxType
    {
        Source, 
        Target
    }
}
