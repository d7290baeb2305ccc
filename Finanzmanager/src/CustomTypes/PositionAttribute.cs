/*
 * Attribute holding a property's sort keys; PropertyTypeConverter orders properties by
 * GroupPosition first, then Number, then Priority, using 0 for unmarked properties.
 */
namespace Finanzmanager.CustomTypes
{
    public class PositionAttribute : System.Attribute
    {
        public PositionAttribute(int Position, int Priority = 0, int GroupPosition = 0)
        {
            this.Number = Position;
            this.Priority = Priority;
            this.GroupPosition = GroupPosition;
        }

        public int Number { get; }
        public int Priority { get; }
        public int GroupPosition { get; }
    }
}
