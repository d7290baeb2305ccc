/*
 * Fills the license text box, while the control is built, from a text file embedded in the
 * assembly.
 */
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Controls;

namespace Finanzmanager.View.Usercontrol.Backstage
{
    /// <summary>
    /// Interaktionslogik für Licenses.xaml
    /// </summary>
    public partial class Licenses : UserControl
    {
        public Licenses()
        {
            InitializeComponent();
            StringBuilder LicenseStringBuilder = new StringBuilder();

            // The name must match the embedded resource; a missing resource gives a null stream,
            // so the StreamReader constructor throws and the control fails to construct.
            Stream licenseStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Finanzmanager.Resources.FM-License.txt");
            StreamReader licenseStreamReader = new StreamReader(licenseStream);
            // Peek returns -1 at the end of the stream; AppendLine rejoins the lines with the
            // environment's newline.
            while (licenseStreamReader.Peek() != -1)
            {
                LicenseStringBuilder.AppendLine(licenseStreamReader.ReadLine());
            }
            TxtFMLicense.Text = LicenseStringBuilder.ToString();
            LicenseStringBuilder.Clear();
            licenseStreamReader.Dispose();
            licenseStream.Dispose();
        }
    }
}
