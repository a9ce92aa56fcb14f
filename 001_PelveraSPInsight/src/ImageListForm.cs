/*
 * Windows Forms form whose constructor only builds the designer-defined image list.
 */
using System.Windows.Forms;

namespace Pelvera.SPInsight
{
    public partial class ImageListForm : Form
    {
        public ImageListForm()
        {
            InitializeComponent();
        }
    }
}
