using System.ComponentModel.Design;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Contracts.My {

    [DebuggerNonUserCode]
    [HideModuleName]
    [StandardModule]
    internal sealed class MySettingsProperty {

        [HelpKeyword("My.Settings")]
        internal static MySettings Settings {
            get {
                return MySettings.Default;
            }
        }
    }
}
