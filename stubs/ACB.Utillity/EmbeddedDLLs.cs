// Stand-in for the maker's ACB.Utillity library (EmbeddedDLLs), which is not served here.
using System;
using System.IO;
using System.Linq;
using System.Reflection;

namespace ACB.Utillity
{
    /// <summary>Loads assemblies that the program carries as embedded resources.</summary>
    public static class EmbeddedDLLs
    {
        private static bool _Initialized;

        /// <summary>
        /// From now on an assembly that is not found next to the program is loaded from the entry
        /// assembly's manifest resource whose name ends with "&lt;assembly name&gt;.dll", if there is one.
        /// </summary>
        public static void Init()
        {
            if (_Initialized) return;
            _Initialized = true;
            AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
            {
                Assembly lEntry = Assembly.GetEntryAssembly();
                if (lEntry == null) return null;
                string lFile = new AssemblyName(args.Name).Name + ".dll";
                string lResource = lEntry.GetManifestResourceNames().FirstOrDefault(r => r.EndsWith(lFile, StringComparison.OrdinalIgnoreCase));
                if (lResource == null) return null;
                using (Stream lStream = lEntry.GetManifestResourceStream(lResource))
                using (MemoryStream lBuffer = new MemoryStream())
                {
                    lStream.CopyTo(lBuffer);
                    return Assembly.Load(lBuffer.ToArray());
                }
            };
        }
    }
}
