// Stands in for the maker's Pelvera.Office.Application.UI.FormView (one page of a WinForms wizard).
using System.ComponentModel;
using System.Windows.Forms;

namespace Pelvera.Office.Application.UI
{
    /// <summary>
    /// A wizard page: a user control shown by a NavigatorBase in its panel. Pages override
    /// Validate and Save; the navigator calls them before it leaves the page.
    /// </summary>
    public partial class FormView : UserControl
    {
        /// <summary>Shows validation errors of the page.</summary>
        protected ErrorProvider FormViewError;

        public FormView()
            : this(string.Empty)
        {
        }

        public FormView(string viewName)
        {
            ViewName = viewName;
            FormViewError = new ErrorProvider();
            FormViewError.ContainerControl = this;
        }

        /// <summary>Name under which the navigator knows the page.</summary>
        [Browsable(false)]
        public string ViewName { get; private set; }

        /// <summary>Title of the page.</summary>
        public string Title { get; set; }

        /// <summary>Short description of the page.</summary>
        public string Description { get; set; }

        /// <summary>True once the user changed something on the page since it was last saved.</summary>
        [Browsable(false)]
        public bool IsDirty { get; set; }

        /// <summary>The navigator showing the page.</summary>
        [Browsable(false)]
        public NavigatorBase Navigator { get; internal set; }

        /// <summary>True when the page's input lets the wizard leave it.</summary>
        public new virtual bool Validate()
        {
            return true;
        }

        /// <summary>Keeps the page's input; the base marks the page clean.</summary>
        public virtual void Save()
        {
            IsDirty = false;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && FormViewError != null)
            {
                FormViewError.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
