// Stand-in for Crownwood.Magic.Controls.WizardPage (not served by NuGet): a container with the title and
// subtitle the wizard shows above it.
using System.Windows.Forms;

namespace Crownwood.Magic.Controls
{
    public class WizardPage : ContainerControl
    {
        public string Title { get; set; }
        public string SubTitle { get; set; }
    }
}
