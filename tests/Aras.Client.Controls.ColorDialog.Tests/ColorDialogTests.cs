/*
 * Drives the colour dialog through FormHost, which closes the modal dialog with a chosen result.
 * OK must give the picked colour as a lowercase hex string, and Cancel must give the colour string
 * exactly as it was given, even a name that is not hex.
 */
using System.Windows.Forms;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class ColorDialogTests
    {
        [Fact]
        public void ThePickedColourComesBackAsHex()
        {
            string picked = null;
            FormHost.Run(form =>
            {
                // The timer is armed before GetColor blocks in its modal loop, so the answer
                // arrives while the dialog is open.
                FormHost.AnswerNextDialog(form, DialogResult.OK);
                picked = new ColorDialog().GetColor("Red", false);
            });
            Assert.Equal("#ff0000", picked);
        }

        [Fact]
        public void CancelGivesBackTheColourAsItWasGiven()
        {
            string picked = null;
            FormHost.Run(form =>
            {
                // The non-hex combo (with its tooltip text from the resources) is built as well.
                FormHost.AnswerNextDialog(form, DialogResult.Cancel);
                picked = new ColorDialog().GetColor("btnface", true);
            });
            Assert.Equal("btnface", picked);
        }
    }
}
