// Stands in for the maker's Pelvera.Office.Application.UI.NavigatorBase (page navigation of a WinForms wizard).
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Pelvera.Office.Application.UI
{
    /// <summary>
    /// Shows one wizard page at a time in a panel. Derived navigators list the page names in
    /// Views (Initialize) and create each page on first use (CreateFormView); pages are kept, so
    /// going back shows them as they were left. Navigate("next"/"back"/"finish") moves as the
    /// shown page allows, and ViewActivated tells the wizard which moves the page allows now.
    /// </summary>
    public abstract partial class NavigatorBase
    {
        private readonly Panel containerPanel;
        private readonly LinkedList<string> views = new LinkedList<string>();
        private readonly Dictionary<string, FormView> createdViews = new Dictionary<string, FormView>(StringComparer.OrdinalIgnoreCase);
        private LinkedListNode<string> currentNode;
        private bool initialized;

        protected NavigatorBase(Panel containerPanel)
        {
            if (containerPanel == null)
            {
                throw new ArgumentNullException("containerPanel");
            }
            this.containerPanel = containerPanel;
        }

        public event EventHandler<ViewActivatedEventArgs> ViewActivated;

        /// <summary>Names of the pages, in Next order.</summary>
        protected LinkedList<string> Views
        {
            get { return views; }
        }

        /// <summary>True when the first page is a welcome page.</summary>
        public bool IsWelcomeViewAttached { get; set; }

        /// <summary>The shown page; Nothing before StartNavigation.</summary>
        public FormView CurrentView
        {
            get { return currentNode != null ? GetView(currentNode.Value) : null; }
        }

        /// <summary>Name of the page Next goes to, or String.Empty on the last page.</summary>
        public string NextViewName
        {
            get { return currentNode != null && currentNode.Next != null ? currentNode.Next.Value : string.Empty; }
        }

        /// <summary>Name of the page Back goes to, or String.Empty on the first page.</summary>
        public string PreviousViewName
        {
            get { return currentNode != null && currentNode.Previous != null ? currentNode.Previous.Value : string.Empty; }
        }

        /// <summary>Lists the page names in Views.</summary>
        protected abstract void Initialize();

        /// <summary>Creates the page of the given name.</summary>
        protected abstract FormView CreateFormView(string viewName);

        /// <summary>Lists the pages and shows the first one.</summary>
        public void StartNavigation()
        {
            if (!initialized)
            {
                Initialize();
                initialized = true;
            }

            if (views.First != null)
            {
                ShowView(views.First);
            }
            else
            {
                OnViewActivated(new ViewActivatedEventArgs(null));
            }
        }

        /// <summary>
        /// Moves "next", "back" or "finish" (any case) as the shown page allows; "cancel" asks
        /// CanCancel. Returns whether the move was made.
        /// </summary>
        public bool Navigate(string direction)
        {
            FormView view = CurrentView;
            IWizardViewTransition transition = view as IWizardViewTransition;
            switch ((direction ?? string.Empty).Trim().ToLowerInvariant())
            {
                case "next":
                    if (currentNode == null || currentNode.Next == null || (transition != null && !transition.SupportsNext))
                    {
                        return false;
                    }
                    if (!view.Validate())
                    {
                        return false;
                    }
                    view.Save();
                    ShowView(currentNode.Next);
                    return true;

                case "back":
                    if (currentNode == null || currentNode.Previous == null || (transition != null && !transition.SupportsBack))
                    {
                        return false;
                    }
                    if (transition != null && transition.ValidateOnBack)
                    {
                        if (!view.Validate())
                        {
                            return false;
                        }
                        view.Save();
                    }
                    ShowView(currentNode.Previous);
                    return true;

                case "finish":
                    if (view == null || (transition != null && !transition.SupportsFinish))
                    {
                        return false;
                    }
                    if (!view.Validate())
                    {
                        return false;
                    }
                    view.Save();
                    return true;

                case "cancel":
                    return CanCancel();

                default:
                    return false;
            }
        }

        /// <summary>True when the shown page lets the wizard be cancelled.</summary>
        public bool CanCancel()
        {
            IWizardViewTransition transition = CurrentView as IWizardViewTransition;
            return transition == null || transition.SupportsCancel;
        }

        /// <summary>A page asks the wizard to read its allowed moves again (raises ViewActivated for it).</summary>
        public void SendInvalidateRequest(FormView view)
        {
            if (view != null && ReferenceEquals(view, CurrentView))
            {
                OnViewActivated(new ViewActivatedEventArgs(view));
            }
        }

        protected virtual void OnViewActivated(ViewActivatedEventArgs e)
        {
            EventHandler<ViewActivatedEventArgs> handler = ViewActivated;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private FormView GetView(string viewName)
        {
            FormView view;
            if (!createdViews.TryGetValue(viewName, out view))
            {
                view = CreateFormView(viewName);
                if (view != null)
                {
                    view.Navigator = this;
                    createdViews.Add(viewName, view);
                }
            }
            return view;
        }

        private void ShowView(LinkedListNode<string> node)
        {
            FormView view = GetView(node.Value);
            currentNode = node;

            containerPanel.SuspendLayout();
            try
            {
                containerPanel.Controls.Clear();
                if (view != null)
                {
                    view.Dock = DockStyle.Fill;
                    containerPanel.Controls.Add(view);
                    view.Visible = true;
                }
            }
            finally
            {
                containerPanel.ResumeLayout(true);
            }

            OnViewActivated(new ViewActivatedEventArgs(view));
        }
    }
}
