// Stand-in for the licence server (not reachable from this build): it refuses every licence.
using Finanzmanager.Model;

namespace Finanzmanager.Classes.Services
{
    /// <summary>
    /// Stand-in for the vendor's licence server, which activates and confirms licences. The real
    /// server cannot be reached from this build, so this stand-in refuses every licence.
    /// </summary>
    internal class LicenseServer
    {
        public bool Accepts(ProgramLicense License)
        {
            return false;
        }
    }
}
