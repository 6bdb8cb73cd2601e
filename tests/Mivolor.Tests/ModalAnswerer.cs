using System;
using System.Linq;
using System.Windows.Forms;

namespace Mivolor.Tests
{
    /// <summary>
    /// Answers the modal dialogs that a tested path opens: a WinForms timer, ticking inside the
    /// dialog's own message loop, finds the newest open form other than those open at start and
    /// closes it with the given result. The captions it answered are kept for the test to read.
    /// </summary>
    public sealed class ModalAnswerer : IDisposable
    {
        readonly Timer _timer = new Timer { Interval = 100 };
        readonly Form[] _before;
        public readonly System.Collections.Generic.List<string> Answered = new System.Collections.Generic.List<string>();

        public ModalAnswerer(DialogResult result = DialogResult.OK, Action<Form> act = null)
        {
            _before = Application.OpenForms.Cast<Form>().ToArray();
            _timer.Tick += (s, e) =>
            {
                Form open = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && !_before.Contains(f));
                if (open == null)
                    return;
                Answered.Add(open.Text + "|" + string.Join("|", open.Controls.Cast<Control>().Select(c => c.Text)));
                if (act != null)
                    act(open);
                else
                {
                    open.DialogResult = result;
                    open.Close();
                }
            };
            _timer.Start();
        }

        public void Dispose()
        {
            _timer.Stop();
            _timer.Dispose();
        }
    }
}
