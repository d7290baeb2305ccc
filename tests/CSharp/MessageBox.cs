// Test helper, not part of the program: Mono has no WPF, so code that calls WPF's MessageBox cannot be compiled by
// its JIT there. ImportTests hands this assembly in for PresentationFramework when the runtime cannot find it, and
// these types take the place of WPF's MessageBox and its enums; a shown box is answered with None.
// On .NET Framework the real PresentationFramework is found and these types are not used.
namespace System.Windows
{
    public enum MessageBoxButton { OK = 0, OKCancel = 1, YesNoCancel = 3, YesNo = 4 }

    public enum MessageBoxImage { None = 0, Error = 16, Question = 32, Warning = 48, Information = 64 }

    public enum MessageBoxResult { None = 0, OK = 1, Cancel = 2, Yes = 6, No = 7 }

    public static class MessageBox
    {
        public static MessageBoxResult Show(string Text, string Caption, MessageBoxButton Button) => MessageBoxResult.None;

        public static MessageBoxResult Show(string Text, string Caption, MessageBoxButton Button, MessageBoxImage Image) => MessageBoxResult.None;
    }
}
