/*
 * Carries two settable strings, Name and Title, with a parameterless constructor.
 */
namespace Pelvera.SPInsight.Pages
{
    public class ComboBoxModel
    {
        public string Name { get; set; }

        public string Title { get; set; }

        public ComboBoxModel()
        {
        }
    }
}
