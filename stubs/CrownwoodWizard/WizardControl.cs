// Stand-in for Crownwood.Magic.Controls.WizardControl (not served by NuGet): a header with the page's
// title, the selected page, and Back / Next / Finish / Cancel buttons. Next validates the page's controls
// and raises NextClick (cancelable) before it moves on; Back moves back; Finish and Cancel raise their
// events only.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Crownwood.Magic.Controls
{
    public class WizardControl : UserControl
    {
        private Panel _panelTop = new Panel();
        private Panel _panelPage = new Panel();
        protected Panel _panelBottom = new Panel();
        private Label _labelTitle = new Label();
        private Label _labelSubTitle = new Label();
        private Button _buttonBack = new Button();
        private Button _buttonNext = new Button();
        private Button _buttonFinish = new Button();
        protected Button _buttonCancel = new Button();
        private readonly List<WizardPage> _pages = new List<WizardPage>();
        private int _selectedIndex = -1;

        public event CancelEventHandler NextClick;
        public event EventHandler FinishClick;
        public event EventHandler CancelClick;
        public event EventHandler SelectionChanged;

        public WizardControl()
        {
            _panelTop.Dock = DockStyle.Top;
            _panelTop.Height = 56;
            _panelTop.BackColor = SystemColors.Window;
            _labelTitle.Font = new Font(Font, FontStyle.Bold);
            _labelTitle.SetBounds(12, 8, 500, 18);
            _labelSubTitle.SetBounds(24, 28, 500, 18);
            _panelTop.Controls.Add(_labelTitle);
            _panelTop.Controls.Add(_labelSubTitle);
            _panelBottom.Dock = DockStyle.Bottom;
            _panelBottom.Height = 44;
            _panelPage.Dock = DockStyle.Fill;
            int x = 150;
            foreach (Button b in new[] { _buttonBack, _buttonNext, _buttonFinish, _buttonCancel })
            {
                b.SetBounds(x, 10, 80, 24);
                b.CausesValidation = false;
                _panelBottom.Controls.Add(b);
                x += 88;
            }
            _buttonBack.Text = "< Back";
            _buttonNext.Text = "Next >";
            _buttonFinish.Text = "Finish";
            _buttonCancel.Text = "Cancel";
            // In this stub, Back only moves the selection. No BackClick event is raised, so
            // nothing can cancel the move. Crownwood's control raises BackClick first.
            _buttonBack.Click += delegate { SelectedIndex = _selectedIndex - 1; };
            _buttonNext.Click += delegate { OnNextClick(new CancelEventArgs()); };
            _buttonFinish.Click += delegate { if (FinishClick != null) FinishClick(this, EventArgs.Empty); };
            _buttonCancel.Click += delegate { if (CancelClick != null) CancelClick(this, EventArgs.Empty); };
            Controls.Add(_panelPage);
            Controls.Add(_panelTop);
            Controls.Add(_panelBottom);
        }

        public IList<WizardPage> WizardPages { get { return _pages; } }
        public Button BackButton { get { return _buttonBack; } }
        public Button NextButton { get { return _buttonNext; } }
        public Button FinishButton { get { return _buttonFinish; } }
        public WizardPage SelectedPage { get { return _selectedIndex < 0 ? null : _pages[_selectedIndex]; } }

        public int SelectedIndex
        {
            get { return _selectedIndex; }
            set
            {
                if (value < 0 || value >= _pages.Count || value == _selectedIndex)
                    return;
                _panelPage.Controls.Clear();
                _selectedIndex = value;
                WizardPage page = _pages[value];
                page.Dock = DockStyle.Fill;
                _panelPage.Controls.Add(page);
                _labelTitle.Text = page.Title;
                _labelSubTitle.Text = page.SubTitle;
                _buttonBack.Enabled = value > 0;
                _buttonNext.Enabled = value < _pages.Count - 1;
                if (SelectionChanged != null)
                    SelectionChanged(this, EventArgs.Empty);
            }
        }

        public virtual void OnNextClick(CancelEventArgs e)
        {
            if (SelectedPage != null && !SelectedPage.ValidateChildren())
                return;
            if (NextClick != null)
                NextClick(this, e);
            if (!e.Cancel)
                SelectedIndex = _selectedIndex + 1;
        }
    }
}
