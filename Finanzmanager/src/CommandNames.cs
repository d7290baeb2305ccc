namespace Finanzmanager
{
    /// <summary>
    /// Names of the dialog commands; each is passed as the command parameter and compared in the
    /// view models' CommandFired.
    /// </summary>
    public static class CommandNames
    {
        public const string BtnCancel = "BtnCancel";
        public const string BtnOk = "BtnOk";
        public const string BtnManageCategories = "BtnManageCategories";
        public const string BtnManageTags = "BtnManageTags";
        public const string BtnLinkDocument = "BtnLinkDocument";
        public const string BtnDeleteLinkDocument = "BtnDeleteLinkDocument";
        public const string BtnDelIndDate = "BtnDelIndDate";
    }
}
