/*
 * An empty Windows Forms user control that adds nothing to UserControl.
 */
using System.Windows.Forms;

namespace IEHostTestControl
{
    /// <summary>
    /// Inside this namespace, the name Control means this class, not System.Windows.Forms.Control.
    /// </summary>
    public class Control : System.Windows.Forms.UserControl
    {
    }
}
