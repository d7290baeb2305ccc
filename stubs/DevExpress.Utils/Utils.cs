// Stand-in for the DevExpress.Utils types of the DevExpress libraries (DevExpress is not served here):
// the three-state boolean and the float point that the report designer code sets.
namespace DevExpress.Utils
{
    public enum DefaultBoolean { True, False }

    public struct PointFloat
    {
        public PointFloat(float X, float Y) { this.X = X; this.Y = Y; }
        public float X { get; set; }
        public float Y { get; set; }
    }
}
