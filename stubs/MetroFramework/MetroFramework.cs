// Stand-in for MetroFramework (not served by the registries): plain WinForms subclasses with
// only the members that IntegradorFe.Designer.vb sets. They keep the look of WinForms.
using System.Windows.Forms;

namespace MetroFramework
{
    public enum MetroColorStyle { Default, Blue }
    public enum MetroLabelSize { Small, Medium, Tall }
}

namespace MetroFramework.Forms
{
    public class MetroForm : Form
    {
        public MetroColorStyle Style { get; set; }
    }
}

namespace MetroFramework.Controls
{
    public class MetroButton : Button
    {
        public MetroColorStyle Style { get; set; }
    }

    public class MetroLabel : Label
    {
        public MetroLabelSize FontSize { get; set; }
    }
}
