using Finanzmanager.Model;
using System;
using System.IO;
using System.Xml.Linq;

namespace Finanzmanager.Classes.Services
{
    /// <summary>
    /// Licence check of the premium functions. A licence counts only when the licence server
    /// accepts it; the program itself never decides that a licence is valid.
    /// </summary>
    public class License : IDisposable
    {
        private readonly LicenseServer _Server = new LicenseServer();

        /// <summary>
        /// The licence file next to the executable, the one App activates at start.
        /// </summary>
        private static string LicenseFile => Path.Combine(App.ApplicationStartupPath, "license.xml");

        public bool HasValidLicense()
        {
            return GetLicense().IsValid;
        }

        /// <summary>
        /// The licence of this installation (empty without a licence file), with IsValid as the
        /// server answers for it.
        /// </summary>
        public ProgramLicense GetLicense()
        {
            ProgramLicense lLicense = File.Exists(LicenseFile) ? ReadLicense(LicenseFile) : new ProgramLicense();
            lLicense.IsValid = !string.IsNullOrEmpty(lLicense.SerialNumber) && _Server.Accepts(lLicense);
            return lLicense;
        }

        /// <summary>
        /// Activates the licence held in a licence file (elements named like the ProgramLicense
        /// properties under a root element).
        /// </summary>
        public bool Activate(FileInfo LicenseFile)
        {
            return Activate(ReadLicense(LicenseFile.FullName));
        }

        public bool Activate(string SerialNumber, string EMail)
        {
            return Activate(new ProgramLicense { SerialNumber = SerialNumber, EMail = EMail, ComputerId = Environment.MachineName, ActivationTime = DateTime.Now });
        }

        /// <summary>
        /// An accepted licence is written to the licence file, so the start after the restart finds it.
        /// </summary>
        private bool Activate(ProgramLicense License)
        {
            License.IsValid = _Server.Accepts(License);
            if (License.IsValid)
            {
                new XDocument(new XElement("License",
                    new XElement(nameof(ProgramLicense.SerialNumber), License.SerialNumber),
                    new XElement(nameof(ProgramLicense.Owner), License.Owner),
                    new XElement(nameof(ProgramLicense.EMail), License.EMail),
                    new XElement(nameof(ProgramLicense.DateOfPurchase), License.DateOfPurchase),
                    new XElement(nameof(ProgramLicense.ActivationKey), License.ActivationKey),
                    new XElement(nameof(ProgramLicense.ComputerId), License.ComputerId))).Save(LicenseFile);
            }
            return License.IsValid;
        }

        /// <summary>
        /// An unreadable file gives an empty licence, which the server refuses like any other.
        /// </summary>
        private static ProgramLicense ReadLicense(string File)
        {
            try
            {
                XElement lRoot = XDocument.Load(File).Root;
                return new ProgramLicense
                {
                    SerialNumber = (string)lRoot.Element(nameof(ProgramLicense.SerialNumber)) ?? string.Empty,
                    Owner = (string)lRoot.Element(nameof(ProgramLicense.Owner)) ?? string.Empty,
                    EMail = (string)lRoot.Element(nameof(ProgramLicense.EMail)) ?? string.Empty,
                    DateOfPurchase = (string)lRoot.Element(nameof(ProgramLicense.DateOfPurchase)) ?? string.Empty,
                    ActivationKey = (string)lRoot.Element(nameof(ProgramLicense.ActivationKey)) ?? string.Empty,
                    ComputerId = (string)lRoot.Element(nameof(ProgramLicense.ComputerId)) ?? string.Empty
                };
            }
            catch (Exception)
            {
                return new ProgramLicense();
            }
        }

        public void Dispose()
        {
        }
    }
}
