using System;
using System.Windows.Input;

namespace Finanzmanager.Utilities.CustomTypes
{
    /// <summary>
    /// Class to bind for the ContextMenu.
    /// Follows Command Pattern Desgin.
    /// </summary>
    public class Command
    {
        /// <summary>
        /// Action is required; Name and Parameter may be null.
        /// </summary>
        public Command(object Parameter, string Name, ICommand Action)
        {
            this.Name = Name;
            this.Parameter = Parameter;
            this.Action = Action ?? throw new Exception("'Action' not defined!");
        }

        public ICommand Action { get; set; }
        public string Name { get; set; }
        public object Parameter { get; set; }
    }

}
