// Stand-in for the COM libraries "Microsoft ADO Ext. for DDL and Security" (ADOX.Catalog) and
// "Microsoft Jet and Replication Objects" (JRO.JetEngine) that Database creates with New.
// Each class hands its call on to the registered COM engine of the same ProgId, late bound. Where
// none is registered (no COM, no Jet), it fails like the interop class does on such a machine:
// with a COMException "class not registered" (0x80040154).
using System;
using System.Reflection;
using System.Runtime.InteropServices;

namespace ADOX {
    public class Catalog {
        private readonly object _Engine = ComEngine.Create("ADOX.Catalog", typeof(Catalog));

        public object Create(string ConnectString) {
            return ComEngine.Call(_Engine, "Create", ConnectString);
        }

        public object ActiveConnection {
            get { return ComEngine.Call(_Engine, "ActiveConnection"); }
        }
    }

    internal static class ComEngine {
        private const int REGDB_E_CLASSNOTREG = unchecked((int)0x80040154);

        internal static object Create(string ProgId, Type StandIn) {
            Type lType = null;
            try { lType = Type.GetTypeFromProgID(ProgId, false); } catch (Exception) { }
            if (lType == null || lType == StandIn || !lType.IsCOMObject)
                throw new COMException("Class not registered: " + ProgId, REGDB_E_CLASSNOTREG);
            return Activator.CreateInstance(lType);
        }

        // A method call or a property read, as a late-bound call in VB makes it.
        internal static object Call(object Engine, string Member, params object[] Args) {
            try {
                return Engine.GetType().InvokeMember(Member, BindingFlags.InvokeMethod | BindingFlags.GetProperty, null, Engine, Args);
            } catch (TargetInvocationException ex) when (ex.InnerException != null) {
                throw ex.InnerException;
            }
        }
    }
}

namespace JRO {
    public class JetEngine {
        private readonly object _Engine = ADOX.ComEngine.Create("JRO.JetEngine", typeof(JetEngine));

        public void CompactDatabase(string SourceConnection, string DestConnection) {
            ADOX.ComEngine.Call(_Engine, "CompactDatabase", SourceConnection, DestConnection);
        }
    }
}
