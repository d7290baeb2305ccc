/*
 * Backs the general page of the backstage view: the application version and license activation by
 * serial number and e-mail or by license file. The constructor builds the commands and fills the
 * activation fields from the stored license, which the License controller fetches on first use and
 * this class caches. Both activation commands are enabled by BtnActivateEnabled; a successful
 * activation sets the license flag, turns the dashboard setting on and restarts the application.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Services;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Win32;
using Microsoft.Practices.Unity;
using System;
using System.Diagnostics;
using System.IO;
using Common = Finanzmanager.Classes.Functions.Common;

namespace Finanzmanager.ViewModel.Usercontrol.Backstage
{
    /// <summary>
    /// View model for the general page; activation input is kept in local fields until a command
    /// uses it.
    /// </summary>
    public class General : WorkspaceBase
    {
        #region constructors

        #region public

        public General(string name, bool preRender, IUnityContainer unityContainer = null) : base(name, preRender, unityContainer)
        {
            CreateCommands();
            _ActivationNumber = ProgramLicense.SerialNumber;
            _ActivationEMail = ProgramLicense.EMail;
        }

        #endregion public

        #endregion constructors

        #region properties

        #region public

        /// <summary>
        /// The version comes from the application assembly name.
        /// </summary>
        public string Version => App.AppAssemblyName.Version.ToString();


        public string ActivationNumber
        {
            get => _ActivationNumber;
            set
            {
                // Spaces are removed, so "AB12 CD34" is stored as "AB12CD34"; null and empty
                // values are kept as they are.
                if (!string.IsNullOrEmpty(value))
                {
                    value = value.Replace(" ", "");
                }
                _ActivationNumber = value;
                OnPropertyChanged(nameof(ActivationNumber));
            }
        }

        public string ActivationEMail
        {
            get => _ActivationEMail;
            set
            {
                _ActivationEMail = value;
                OnPropertyChanged(nameof(ActivationEMail));
            }
        }

        #endregion public

        #region private

        /// <summary>
        /// Loaded on first access; if GetLicense returns null, the next access asks again.
        /// </summary>
        private Model.ProgramLicense ProgramLicense
        {
            get
            {
                if (_ProgramLicense == null)
                {
                    _ProgramLicense = Resolve<License>().GetLicense();
                }
                return _ProgramLicense;
            }
        }

        /// <summary>
        /// Always enabled without a valid license. With one, both fields must be filled and differ
        /// from the stored license, or that license must be absent or invalid: the same e-mail and
        /// number disables it, a changed e-mail enables it.
        /// </summary>
        private bool BtnActivateEnabled => !ProgramSetting.HasValidLicense || (!string.IsNullOrEmpty(ActivationEMail) && !string.IsNullOrEmpty(ActivationNumber) && (ProgramLicense == null || !ProgramLicense.IsValid || !ProgramLicense.EMail.Equals(ActivationEMail) || !ProgramLicense.SerialNumber.Equals(ActivationNumber)));

        #endregion

        #endregion properties

        #region events
        #endregion events

        #region functions

        #region private

        /// <summary>
        ///  <remarks> this functions creates all commands for this settings object </remarks>
        /// </summary>
        private void CreateCommands()
        {
            Commands.Clear();
            AttachedCommands.Clear();
            // Without a language entry this button gets an empty label.
            Commands.Add("BtnShop", new Command("BtnShop", lng.GetValue("General", "BtnShop", ""), new RelayCommand(CommandFired)));
            Commands.Add("BtnActivate", new Command("BtnActivate", lng.GetValue("General", "BtnActivate", "Aktivieren"), new RelayCommand(CommandFired, o => BtnActivateEnabled)));
            Commands.Add("BtnReadLicenseFile", new Command("BtnReadLicenseFile", lng.GetValue("General", "BtnReadLicenseFile", "Lizenzdatei"), new RelayCommand(CommandFired, o => BtnActivateEnabled)));
        }

        /// <summary>
        ///  <remarks> handles the commands </remarks>
        /// </summary>
        /// <param name="o"></param>
        void CommandFired(object o)
        {
            if (o == null)
                return;
            switch (o.ToString())
            {
                case "BtnShop":
                    // Opens the shop page through the shell.
                    Process.Start(new ProcessStartInfo("https://shop.example/produkt/haushaltsbuch-sonderfunktionen/"));
                    break;
                case "BtnActivate":
                case "BtnReadLicenseFile":
                    // Both commands share this path; the License controller is disposed once it
                    // ends.
                    using (var Controller = Resolve<License>())
                    {
                        var Activated = false;
                        if (o.ToString().Equals("BtnReadLicenseFile"))
                        {
                            OpenFileDialog LicenseDialog = new OpenFileDialog() { Filter = "Lizenzdatei (*.xml)|*.xml" };
                            // Cancelling the dialog leaves Activated false, so nothing else
                            // happens.
                            if (LicenseDialog.ShowDialog() == true)
                            {
                                Activated = Controller.Activate(new System.IO.FileInfo(LicenseDialog.FileName));
                            }
                        }
                        else
                        {
                            Activated = Controller.Activate(ActivationNumber, ActivationEMail);
                        }
                        if (Activated)
                        {
                            // A ProgramSettings instance built with explicit constructor arguments
                            // on this container, disposed right after the dashboard flag is set.
                            using (var ProgramSettings1 = Resolve<ProgramSettings>(new ParameterOverride("name", "ProgramSettings"), new ParameterOverride("preRender", false), new ParameterOverride("unityContainer", IUContainer)))
                            {
                                ProgramSetting.HasValidLicense = true;
                                ProgramSettings1.ShowDashboard = true;
                            }
                            App.ShowMsgBox(lng.GetValue("General", "ThxRegister", "Vielen Dank. Die Änderungen werden erst nach einem Neustart der Anwendung wirksam."));
                            // The application restarts after the message, since the changes apply
                            // only then.
                            Common.RestartApplication();
                        }
                    }
                    break;
            }
        }

        #endregion private

        #region public

        public override void isSwitchToView()
        {
            // when switched to view
        }

        #endregion public

        #endregion functions

        #region members

        #region public

        #endregion public

        #region private

        /// <summary>
        /// Filled in the constructor from the stored license, so the fields show the current
        /// registration.
        /// </summary>
        private string _ActivationNumber, _ActivationEMail;
        private Model.ProgramLicense _ProgramLicense;

        #endregion private

        #endregion members
    }
}
