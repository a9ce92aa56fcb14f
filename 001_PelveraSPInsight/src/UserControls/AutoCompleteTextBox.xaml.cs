/*
 * Provides a text box that shows a drop-down of matching strings as the user types. Each user edit
 * either runs the search at once or, when DelayTime is above zero, starts a timer and runs it
 * later on the UI thread. The search keeps the stored strings that begin with the current text and
 * opens the combo box only when there are matches. Both child controls are arranged to the same
 * full size, and the text box is drawn over the combo box so that only its drop-down shows.
 * Choosing a suggestion writes it back into the text box after setting a flag, so that this change
 * does not start another search.
 */
using System;
using System.Collections.Specialized;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for AutoCompleteTextBox.xaml
    /// </summary>
    public partial class AutoCompleteTextBox : Canvas
    {
        #region Private Members
        /// <summary>
        /// Visual children of the canvas in drawing order: the combo box is added first and the
        /// text box second, so the text box is drawn on top of it.
        /// </summary>
        private VisualCollection Controls;
        private TextBox _textbox;
        private ComboBox _popUp;
        private StringCollection _strCollection;
        private Timer _timer;
        /// <summary>
        /// Set just before the text is changed in code; the next TextChanged clears it and skips
        /// the search once.
        /// </summary>
        private bool _isTextChangedFromComboBox;
        /// <summary>
        /// Delay in milliseconds before a search; zero or less searches synchronously.
        /// </summary>
        private int _delaytime;
        private Brush _borderbrush;
        /// <summary>
        /// Minimum text length before any matching is done; defaults to 2.
        /// </summary>
        private int _threshold;
        public bool _isReadOnly;
        #endregion

        #region Constructors

        public AutoCompleteTextBox()
        {
            // GetVisualChild and VisualChildrenCount read from this collection rather than from
            // Canvas.Children.
            this.Controls = new VisualCollection(this);
            InitializeComponent();
            this._strCollection = new StringCollection(); 
            this._threshold = 2;
            _timer = new Timer();
            // System.Timers.Timer raises Elapsed on a thread-pool thread, so the handler must
            // marshal the search back to the dispatcher.
            _timer.Elapsed += new ElapsedEventHandler(Timer_Elapsed);
            _popUp = new ComboBox();
            _popUp.IsSynchronizedWithCurrentItem=true;
            // Keeps Tab from landing on the combo box; it gets focus only through the Up and Down
            // keys.
            _popUp.IsTabStop = false;
            _popUp.SelectionChanged += new SelectionChangedEventHandler(PopUp_SelectionChanged);
            _textbox = new TextBox();
            _textbox.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(_textbox_PreviewKeyDown);
            _textbox.TextChanged += new TextChangedEventHandler(Textbox_TextChanged);
            _textbox.VerticalContentAlignment = VerticalAlignment.Center;
            this.Controls.Add(_popUp);
            this.Controls.Add(_textbox);
        }

        #endregion

        #region Public Members
        public string Text
        {get { return _textbox.Text; }set { this._isTextChangedFromComboBox = true; _textbox.Text = value; }}
        public bool IsReadOnly
        {
            get
            {
                return _isReadOnly;
            }
            set
            {
                _isReadOnly = value;
                // Mirrors the setting onto the inner text box.
                _textbox.IsReadOnly = _isReadOnly;
            }
        }
       
        public int DelayTime { get { return this._delaytime;}set { this._delaytime = value; } }

        public Brush BorderBrush
        {
            get
            {
                return _borderbrush;
            }
            set
            {
                _borderbrush = value;
            }
        }
        public int Threshold
        {
            get { return this._threshold; }
            set { this._threshold = value; }
        }
        public void AddItem(string entry)
        {
            _strCollection.Add (entry);
        }
        public void AddCollection(StringCollection collection)
        {
            // Replaces the stored list instead of appending to it, so entries added earlier with
            // AddItem are no longer searched.
            this._strCollection = collection;
        }

        #endregion

        #region Private Methods
        private void PopUp_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Items.Clear during a new search leaves no selection, and that event is ignored here.
            if (_popUp.SelectedItem != null)
            {
                _isTextChangedFromComboBox = true;
                ComboBoxItem currentitem = (ComboBoxItem)_popUp.SelectedItem;
                _textbox.Text = currentitem.Content.ToString();
                _textbox.Focus();
                // Puts the caret after the chosen text.
                _textbox.SelectionStart = _textbox.Text.Length;
            }
        }
        /// <summary>
        /// Rebuilds the suggestion list from scratch: with threshold 2, text "ap" and strings
        /// {apple, grape, apricot}, it adds apple and apricot and opens the drop-down. Below the
        /// threshold the list stays empty. StartsWith is case-sensitive here.
        /// </summary>
        private void FindMatchingTerms()
        {
            try
            {
                _popUp.Items.Clear();
                if (_textbox.Text.Length >= _threshold)
                {
                    foreach (string s in _strCollection)
                    {
                        if (s.StartsWith(_textbox.Text))
                        {
                            ComboBoxItem currentitem = new ComboBoxItem();
                            currentitem.Content = s.ToString();
                            _popUp.Items.Add(currentitem);
                        }
                    }
                    // Closes the drop-down when nothing matched.
                    _popUp.IsDropDownOpen = _popUp.HasItems;
                }
            }
            catch
            {
            }
        }
        private void Timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Stopping makes each started wait produce only one search.
            _timer.Stop();
            // The combo box may only be touched on the UI thread.
            this.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, new timeEllapsed(FindMatchingTerms));
        }
        private void Textbox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Consumes the flag set by Text or by a chosen suggestion, so the change they caused
            // does not start a search.
            if (this._isTextChangedFromComboBox == true)
            {
                this._isTextChangedFromComboBox = false;
                return;
            }
            if (this._delaytime > 0)
            {
                _timer.Interval = this._delaytime;
                _timer.Start();
            }
            else
            {
                FindMatchingTerms();
            }
        }
        protected override Size ArrangeOverride(Size arrangeSize)
        {
            // Both children get the full rectangle, so they overlap exactly.
            _textbox.Arrange(new Rect(arrangeSize));
            _popUp.Arrange(new Rect(arrangeSize));
            return base.ArrangeOverride(arrangeSize);
        }
        protected override System.Windows.Media.Visual GetVisualChild(int index)
        {
            return Controls[index];
        }
        protected override int VisualChildrenCount
        {
            get { return Controls.Count; }
        }
        private void _textbox_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // The key is not marked handled, so the text box still receives it after focus moves
            // to the list.
            if (e.Key == System.Windows.Input.Key.Down && _popUp.Items.Count > 0)
            {
                _popUp.Focus();
            }
            if (e.Key == System.Windows.Input.Key.Up && _popUp.Items.Count > 0)
            {
                _popUp.Focus();
            }
        }

        private void AutoCompleteTextBox_Loaded(object sender, RoutedEventArgs e)
        {
            // Copies the application's ThemeBrush into local resources; if it is absent, the
            // as-casts give null borders.
            this.Resources["ThemeBrush"] = System.Windows.Application.Current.Resources["ThemeBrush"];
            _textbox.BorderBrush = this.Resources["ThemeBrush"] as Brush;
            _popUp.BorderBrush = this.Resources["ThemeBrush"] as Brush;
        }
        #endregion

        #region Delegate Methods
        /// <summary>
        /// Signature used to pass FindMatchingTerms to Dispatcher.BeginInvoke.
        /// </summary>
        private delegate void timeEllapsed();
        #endregion
    }
}
