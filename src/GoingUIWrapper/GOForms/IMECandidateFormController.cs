using System;
using System.Drawing;
using System.Linq;
using GOForms.GOWidgets;

namespace GOForms
{
    /// <summary>
    /// The candidate window, placed under the composition caret. The selection is handed to UiLayer,
    /// where the engine reads it back.
    /// </summary>
    internal class IMECandidateFormController : IDisposable
    {
        internal readonly PopupForm Form = new PopupForm();
        internal readonly CandidateGrid Grid = new CandidateGrid();

        public IMECandidateFormController()
        {
            Form.Controls.Add(Grid);
            Grid.SelectionChanged += (index, cell) =>
            {
                UiLayer.Instance.SelectedIndexOf1DCandidate = index;
                UiLayer.Instance.SelectedIndexOf2DCandidate = cell;
            };
        }

        /// <summary>Shows the candidates: one row to a line, the candidates of a row separated by spaces.</summary>
        public void SetCandidates(string candidates)
        {
            Grid.SetCandidates(candidates.Split('\n')
                .Select(row => row.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                .Where(row => row.Length != 0).ToArray());
            Form.ClientSize = Grid.Size;
            IMECompRichForm comp = UIWrapperBase<IMECompRichForm>.Instance();
            Form.Location = new Point(comp.GetCaretPosX(), comp.Bottom);
            Form.Show();
        }

        public void Dispose() => Form.Dispose();
    }
}
