namespace Finanzmanager
{
    /// <summary>
    /// Exit codes the application ends with; the values are those of the VB version
    /// (Application.xaml.vb), so scripts that start the program read the same codes.
    /// </summary>
    public static class ExitCodes
    {
        public enum ExitCode
        {
            ApplicationError = 1,
            DatabasePassword = 10,
            NoDefaultUser = 120,
            DatabaseVersion = 130,
            DatabaseSettings = 1001,
            XmlContentCheck = 1002
        }
    }
}
