// Stand-in for the maker's small screen controls and style guide (JALDETO.GUI, JALDETO.GUI.Controls): the button
// CJaldetoButton, the wizard step bar CJaldetoProgressBar, eStyleGuide and CJaldetoStyleGuideColors.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace JALDETO.GUI
{
    /// <summary>Looks a control can take from the style guide.</summary>
    public enum eStyleGuide { Button, PushButtonSmall }

    /// <summary>The style guide's colours.</summary>
    public static class CJaldetoStyleGuideColors
    {
        /// <summary>Bands and separators of the navigation (caption band, step bar).</summary>
        public static readonly Color COLOR_JALDETO_NAVIGATION = Color.FromArgb(203, 225, 241);
        /// <summary>Face of the buttons.</summary>
        public static readonly Color COLOR_JALDETO_BUTTON = Color.FromArgb(230, 241, 250);
        /// <summary>Frame of the buttons and the done steps of the step bar.</summary>
        public static readonly Color COLOR_JALDETO_DARK = Color.FromArgb(0, 70, 140);
    }
}

namespace JALDETO.GUI.Controls
{
    /// <summary>A push button drawn after the style guide.</summary>
    public class CJaldetoButton : Button
    {
        private eStyleGuide m_StyleGuide;
        private bool m_ParentBackColorWhite;

        public CJaldetoButton()
        {
            BackColor = CJaldetoStyleGuideColors.COLOR_JALDETO_BUTTON;
            StyleGuide = eStyleGuide.Button;
        }

        /// <summary>The look: a flat button with a dark frame; PushButtonSmall with the smaller font.</summary>
        public eStyleGuide StyleGuide
        {
            get { return m_StyleGuide; }
            set
            {
                m_StyleGuide = value;
                FlatStyle = FlatStyle.Flat;
                FlatAppearance.BorderColor = CJaldetoStyleGuideColors.COLOR_JALDETO_DARK;
                if (value == eStyleGuide.PushButtonSmall) Font = new Font(Font.FontFamily, 8f);
            }
        }

        /// <summary>True when the button stands on a white ground: the frame then takes the navigation colour.</summary>
        public bool ParentBackColorWhite
        {
            get { return m_ParentBackColorWhite; }
            set
            {
                m_ParentBackColorWhite = value;
                FlatAppearance.BorderColor = value ? CJaldetoStyleGuideColors.COLOR_JALDETO_NAVIGATION
                                                   : CJaldetoStyleGuideColors.COLOR_JALDETO_DARK;
            }
        }

        /// <summary>Dictionary key of the text; the screen's SetLanguage sets Text from it ("" = no translation).</summary>
        public string TranslatorKey { get; set; } = "";

        /// <summary>
        /// Draws face, frame and caption itself: Mono lays a button's caption out with a line limit in a box 4 px in from
        /// each side, where one line of Arial 9 may not fit at the designers' 21 px, and then draws no caption.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            using (var face = new SolidBrush(BackColor)) e.Graphics.FillRectangle(face, ClientRectangle);
            ControlPaint.DrawBorder(e.Graphics, ClientRectangle, FlatAppearance.BorderColor, ButtonBorderStyle.Solid);
            TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, Enabled ? ForeColor : SystemColors.GrayText,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
        }
    }

    /// <summary>
    /// The wizard step bar: the steps 1..Steps as numbered marks (those up to State filled) and the buttons Back, Next
    /// (Finish on the last step) and Cancel, whose Tags are "Back", "Next" and "Cancel". A click raises ButtonClicked
    /// with the button and the proposed state: Next State+1 (0 after the last step), Back State-1 (not below 0),
    /// Cancel 0. Setting State moves the marks and sets the buttons back to: Back and Cancel enabled past the start page,
    /// Next enabled.
    /// </summary>
    public class CJaldetoProgressBar : UserControl
    {
        private const int MARK = 22;
        private const int MARK_SPACING = 36;
        private int m_Steps = 1;
        private int m_State;

        public CJaldetoProgressBar()
        {
            BackButton = NewButton("Back", "< Back");
            NextButton = NewButton("Next", "Next >");
            CancelButton = NewButton("Cancel", "Cancel");
            BackColor = CJaldetoStyleGuideColors.COLOR_JALDETO_NAVIGATION;
            Size = new Size(632, 72);
            DoubleBuffered = true;
            State = 0;
        }

        private CJaldetoButton NewButton(string a_tag, string a_text)
        {
            var button = new CJaldetoButton { Tag = a_tag, Text = a_text, Size = new Size(88, 24), Name = "btn" + a_tag };
            button.Click += (s, e) => OnButton(button);
            Controls.Add(button);
            return button;
        }

        public CJaldetoButton BackButton { get; }
        public CJaldetoButton NextButton { get; }
        public CJaldetoButton CancelButton { get; }

        /// <summary>Raised by a click on Back, Next or Cancel, with the proposed new state.</summary>
        public event Action<CJaldetoButton, int> ButtonClicked;

        public int Steps
        {
            get { return m_Steps; }
            set { m_Steps = Math.Max(1, value); State = Math.Min(m_State, m_Steps); }
        }

        /// <summary>The state shown: 0 = start page, 1..Steps = the steps.</summary>
        public int State
        {
            get { return m_State; }
            set
            {
                m_State = Math.Max(0, Math.Min(value, m_Steps));
                BackButton.Enabled = m_State > 0;
                CancelButton.Enabled = m_State > 0;
                NextButton.Enabled = true;
                NextButton.Text = m_State == m_Steps ? "Finish" : "Next >";
                Invalidate();
            }
        }

        public bool BackButtonEnabled { get { return BackButton.Enabled; } set { BackButton.Enabled = value; } }
        public bool NextButtonEnabled { get { return NextButton.Enabled; } set { NextButton.Enabled = value; } }
        public bool CancelButtonEnabled { get { return CancelButton.Enabled; } set { CancelButton.Enabled = value; } }

        private void OnButton(CJaldetoButton a_button)
        {
            int state;
            switch ((string)a_button.Tag)
            {
                case "Next": state = m_State >= m_Steps ? 0 : m_State + 1; break;
                case "Back": state = Math.Max(0, m_State - 1); break;
                default: state = 0; break;
            }
            ButtonClicked?.Invoke(a_button, state);
        }

        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            if (CancelButton == null) return;
            var y = (Height - 24) / 2;
            CancelButton.Location = new Point(Width - 8 - 88, y);
            NextButton.Location = new Point(CancelButton.Left - 16 - 88, y);
            BackButton.Location = new Point(NextButton.Left - 4 - 88, y);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var g = e.Graphics;
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            var dark = CJaldetoStyleGuideColors.COLOR_JALDETO_DARK;
            var y = (Height - MARK) / 2;
            using (var pen = new Pen(dark, 2))
            using (var fill = new SolidBrush(dark))
            using (var font = new Font("Arial", 8f, FontStyle.Bold))
            using (var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
            {
                for (var i = 1; i <= m_Steps; i++)
                {
                    var x = 16 + (i - 1) * MARK_SPACING;
                    if (i > 1) g.DrawLine(pen, x - MARK_SPACING + MARK, y + MARK / 2, x, y + MARK / 2);
                    var r = new Rectangle(x, y, MARK, MARK);
                    var done = i <= m_State;
                    g.FillEllipse(done ? fill : Brushes.White, r);
                    g.DrawEllipse(pen, r);
                    g.DrawString(i.ToString(), font, done ? Brushes.White : fill, r, format);
                }
            }
        }
    }
}
