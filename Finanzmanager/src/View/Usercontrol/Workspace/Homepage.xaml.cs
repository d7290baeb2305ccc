namespace Finanzmanager.View.Usercontrol.Workspace
{
    /// <summary>
    /// Interaktionslogik für Homepage.xaml
    /// </summary>
    public partial class Homepage
    {
        /// <summary>
        /// Fly-in and ready notification come from WorkspaceBase.
        /// </summary>
        public Homepage()
        {
            InitializeComponent();
        }
    }
}
