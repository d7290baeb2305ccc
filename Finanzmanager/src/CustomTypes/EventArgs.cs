/*
 * Event argument wrapper carrying one arbitrary object; the parameterless constructor makes the
 * instance its own argument.
 */
namespace Finanzmanager.CustomTypes
{
    public class EventArgs : System.EventArgs 
    {
        public object EventArgument { get; set; }

        public EventArgs()
        {
            this.EventArgument = this;
        }

        public EventArgs(object Argument)
        {
            this.EventArgument = Argument;
        }
    }
}
