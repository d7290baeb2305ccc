namespace Finanzmanager.Utilities.CustomTypes
{
    /// <summary>
    /// Wraps a single value, so that the XDB provider stores it as one property named "Value".
    /// </summary>
    public class ValueContainer<T>
    {
        public ValueContainer(T Value)
        {
            this.Value = Value;
        }

        public T Value { get; set; }
    }
}
