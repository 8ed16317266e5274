/*
 * Lays candidate strings out in a grid of equal cells sized to the widest candidate, paints the
 * selected cell highlighted, and turns a click into a selection. SetCandidates sizes the grid and
 * resets the selection to the first cell, and every selection goes through SelectCell, which
 * raises SelectionChanged and repaints.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace GOForms.GOWidgets
{
    /// <summary>
    /// Draws candidates in rows of equal cells, the selected one highlighted; a click selects the
    /// candidate under the mouse.
    /// </summary>
    internal class CandidateGrid : Control
    {
        private const int Pad = 4;
        internal string[][] Rows = new string[0][];
        private Point m_selected;
        private Size m_cell;

        /// <summary>The selected candidate's index in the rows read one after another, and its column and row.</summary>
        public event Action<int, Point> SelectionChanged;

        public CandidateGrid()
        {
            DoubleBuffered = true;
        }

        public void SetCandidates(string[][] rows)
        {
            Rows = rows;
            // Every cell takes the width of the widest candidate in any row; DefaultIfEmpty keeps
            // Max from throwing when there are no candidates.
            int width = rows.SelectMany(r => r).Select(c => TextRenderer.MeasureText(c, Font).Width).DefaultIfEmpty(0).Max();
            m_cell = new Size(width + 2 * Pad, Font.Height + 2 * Pad);
            Size = new Size(m_cell.Width * rows.Select(r => r.Length).DefaultIfEmpty(0).Max(), m_cell.Height * rows.Length);
            SelectCell(Point.Empty);
        }

        internal void SelectCell(Point cell)
        {
            m_selected = cell;
            // The flat index is the total length of the rows above plus the column: rows of 3 and
            // 2 with cell (1,1) give 3 + 1 = 4.
            SelectionChanged?.Invoke(Rows.Take(cell.Y).Sum(r => r.Length) + cell.X, cell);
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            for (int y = 0; y < Rows.Length; y++)
            {
                for (int x = 0; x < Rows[y].Length; x++)
                {
                    Rectangle cell = new Rectangle(new Point(x * m_cell.Width, y * m_cell.Height), m_cell);
                    bool selected = m_selected == new Point(x, y);
                    if (selected)
                    {
                        e.Graphics.FillRectangle(SystemBrushes.Highlight, cell);
                    }
                    TextRenderer.DrawText(e.Graphics, Rows[y][x], Font, cell, selected ? SystemColors.HighlightText : ForeColor);
                }
            }
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            Point cell = new Point(e.X / m_cell.Width, e.Y / m_cell.Height);
            // Rows can differ in length, so a click past the end of a short row or below the last
            // row is ignored.
            if (cell.Y < Rows.Length && cell.X < Rows[cell.Y].Length)
            {
                SelectCell(cell);
            }
        }
    }
}
