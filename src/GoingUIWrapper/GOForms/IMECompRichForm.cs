using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using GOForms.GOWidgets;

namespace GOForms
{
    /// <summary>
    /// The composition window: the text being composed, each word underlined on its own, the
    /// highlighted characters marked and the caret drawn before the character at its index.
    /// </summary>
    internal class IMECompRichForm : PopupForm
    {
        private const int Pad = 3;
        internal string[] Words = new string[0];
        internal int CaretIndex, HighlightStart, HighlightLength;

        public IMECompRichForm()
        {
            DoubleBuffered = true;
            Fit();
        }

        private string CompText => string.Concat(Words);

        /// <summary>Shows the composition text; spaces mark the boundaries between its words.</summary>
        public void SetWordBoundary(string words)
        {
            Words = words.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            Fit();
        }

        /// <summary>Places the caret before the character at this index of the composition text.</summary>
        public void SetCaretX(int index)
        {
            CaretIndex = index;
            Invalidate();
        }

        /// <summary>Highlights length characters from start.</summary>
        public void SetHighlight(int start, int length)
        {
            HighlightStart = start;
            HighlightLength = length;
            Invalidate();
        }

        public void ClearComp()
        {
            Words = new string[0];
            CaretIndex = HighlightStart = HighlightLength = 0;
            Fit();
        }

        public void SetFont(int fontHeight, string fontName)
        {
            Font = new Font(fontName, fontHeight, GraphicsUnit.Pixel);
            Fit();
        }

        /// <summary>The caret's x on the screen.</summary>
        public int GetCaretPosX() => Left + XOf(CaretIndex);

        public int GetCompPosX() => Left;

        public int GetCompPosY() => Top;

        /// <summary>The height of a line of composition text.</summary>
        public int GetCompHeight() => Font.Height;

        /// <summary>The x in the window where the character at index starts.</summary>
        private int XOf(int index)
        {
            string text = CompText.Substring(0, Math.Max(0, Math.Min(index, CompText.Length)));
            return Pad + (text.Length == 0 ? 0 : TextRenderer.MeasureText(text, Font, Size.Empty, TextFormatFlags.NoPadding).Width);
        }

        private void Fit()
        {
            ClientSize = new Size(XOf(CompText.Length) + Pad + 1, Font.Height + 2 * Pad + 2);
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            int bottom = Pad + Font.Height;
            int highlightX = XOf(HighlightStart);
            e.Graphics.FillRectangle(SystemBrushes.Highlight, highlightX, Pad, XOf(HighlightStart + HighlightLength) - highlightX, Font.Height);
            TextRenderer.DrawText(e.Graphics, CompText, Font, new Point(Pad, Pad), ForeColor, TextFormatFlags.NoPadding);
            int start = 0;
            foreach (string word in Words)
            {
                e.Graphics.DrawLine(Pens.Black, XOf(start), bottom, XOf(start + word.Length) - 2, bottom);
                start += word.Length;
            }
            e.Graphics.DrawLine(Pens.Black, XOf(CaretIndex), Pad, XOf(CaretIndex), bottom);
        }
    }
}
