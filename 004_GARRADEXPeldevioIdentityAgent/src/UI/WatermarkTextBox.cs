/*
 * Paints a hint over an empty text box after the control's own paint, since a plain TextBox draws
 * no placeholder. Every change that could show or hide the hint invalidates the box so the next
 * paint redraws it: new hint text, the focus flag, typing, or gaining or losing focus.
 */
using System.Drawing;
using System.Windows.Forms;

namespace GARRADEX.PeldevioIdentityAgent.UI
{
    /// <summary>
    /// A text box that shows WatermarkText in grey while it is empty; with ShowWatermarkWithFocus
    /// the hint stays while the box has focus.
    /// </summary>
    public class WatermarkTextBox : TextBox
    {
        /// <summary>
        /// The Win32 paint message.
        /// </summary>
        private const int WM_PAINT = 0x000F;

        private string watermarkText;
        private bool showWatermarkWithFocus;

        public string WatermarkText
        {
            get { return watermarkText; }
            set { watermarkText = value; Invalidate(); }
        }

        public bool ShowWatermarkWithFocus
        {
            get { return showWatermarkWithFocus; }
            set { showWatermarkWithFocus = value; Invalidate(); }
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            // Drawn only after base.WndProc has painted, so the hint lands on top; all four tests
            // must hold, so an empty focused box shows it only when ShowWatermarkWithFocus is
            // true.
            if (m.Msg == WM_PAINT && TextLength == 0 && !string.IsNullOrEmpty(watermarkText) && (showWatermarkWithFocus || !Focused))
            {
                using (Graphics graphics = CreateGraphics())
                {
                    TextRenderer.DrawText(graphics, watermarkText, Font, ClientRectangle, SystemColors.GrayText, BackColor, TextFormatFlags.Left | TextFormatFlags.VerticalCenter);
                }
            }
        }

        protected override void OnTextChanged(System.EventArgs e)
        {
            base.OnTextChanged(e);
            Invalidate();
        }

        protected override void OnGotFocus(System.EventArgs e)
        {
            base.OnGotFocus(e);
            Invalidate();
        }

        protected override void OnLostFocus(System.EventArgs e)
        {
            base.OnLostFocus(e);
            Invalidate();
        }
    }
}
