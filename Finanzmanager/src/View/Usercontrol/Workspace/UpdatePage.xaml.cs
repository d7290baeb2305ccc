namespace Finanzmanager.View.Usercontrol.Workspace
{
    /// <summary>
    /// Interaktionslogik für UpdatePage.xaml
    /// </summary>
    public partial class UpdatePage
    {
        /// <summary>
        /// Fly-in and ready notification come from WorkspaceBase.
        /// </summary>
        public UpdatePage()
        {
            InitializeComponent();
        }
    }
}
