/*
 * Lists the tests of a test collection and, when the user presses Run, hands the selected test to
 * the TestExecutionRequested handler and shows its outcome. The handler does the actual run and
 * reports pass or fail, plus any exception, through the out parameter; the form only displays the
 * result and logs it when a logger was given.
 */
using System.Windows.Forms;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.Tests;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.CommonComponents.Tests
{
    public delegate bool TestExecutionRequestedEventHandler(Test test, out BTException raisedException);

    /// <summary>A dialog that lists the tests of the device and runs the one the user chooses.</summary>
    public class TestForm : Form
    {
        private readonly ListBox _list = new ListBox { Dock = DockStyle.Fill, DisplayMember = "Name" };
        private readonly Label _result = new Label { Dock = DockStyle.Bottom };
        private readonly Logger _logger;

        public TestForm(CalraVia.Core.Tests.Tests tests, BTThemeParser theme, string swName, Logger logger, string language)
        {
            _logger = logger;
            Text = swName;
            foreach (Test test in tests.TestList)
                _list.Items.Add(test);
            var run = new Button { Text = "Run", Dock = DockStyle.Bottom };
            run.Click += (s, e) => RunSelected();
            Controls.AddRange(new Control[] { _list, _result, run });
        }

        public event TestExecutionRequestedEventHandler TestExecutionRequested;

        private void RunSelected()
        {
            var test = _list.SelectedItem as Test;
            if (test == null || TestExecutionRequested == null)
                return;
            BTException raisedException;
            // With several handlers subscribed, the return value and the exception come from the
            // last one called, as for any multicast delegate.
            bool passed = TestExecutionRequested(test, out raisedException);
            // An exception message takes precedence over the pass flag; otherwise the text is, for
            // example, "Reset: OK" or "Reset: KO".
            _result.Text = raisedException != null ? raisedException.Message : test.Name + (passed ? ": OK" : ": KO");
            if (_logger != null)
                _logger.Log(_result.Text);
        }
    }
}
