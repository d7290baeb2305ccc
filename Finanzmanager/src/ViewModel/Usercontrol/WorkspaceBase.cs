/*
 * Abstract base for workspace view models that stores a pre-render flag and a focus flag, and
 * raises ViewIsReady whenever ExecuteWhenViewReady is called.
 */
using System;
using Finanzmanager.Contracts;
using Microsoft.Practices.Unity;
namespace Finanzmanager.ViewModel.Usercontrol
{
    public abstract class WorkspaceBase : ViewModelBase
    {
        public abstract void isSwitchToView();

        public event EventHandler ViewIsReady;

        public WorkspaceBase(string name, bool preRender, IUnityContainer unityContainer = null) : base(name, unityContainer)
        {
            this.IsPreRenderControl = preRender;
        }        

        public virtual void ExecuteWhenViewReady()
        {
            // With no subscribers the null-conditional call does nothing, so calling this early is
            // harmless.
            this.ViewIsReady?.Invoke(this, new EventArgs());
        }       

        public bool HasFocus { get; set; }
        
        protected bool IsPreRenderControl { get; set; }
    }

}
