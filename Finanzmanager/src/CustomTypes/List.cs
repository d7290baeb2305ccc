/*
 * Generic list whose ToString, when enabled in the constructor, joins the items' strings with a
 * separator instead of returning the base class result.
 */
namespace Finanzmanager.CustomTypes
{
    public class List<T> : System.Collections.Generic.List<T>
    {
        private bool OverrideToString { get; set; }

        private string ToStringSeparationValue { get; set; }

        public List (bool OverrideToString = false, string ToStringSeparationValue = ",")
        {
            this.OverrideToString = OverrideToString;
            this.ToStringSeparationValue = ToStringSeparationValue;
        }


        public override string ToString ()
        {

            if (OverrideToString)
            {

                string Value = string.Empty;

                this.ForEach(lItem =>
                {
                    // Items are joined with a placeholder that is replaced by the separator at the
                    // end; e.g. items 1, 2, 3 with "; " give "1; 2; 3".
                    Value += (string.IsNullOrEmpty(Value) ? "" : "{ITEM_SEPARATION_VALUE}") + lItem.ToString();
                });

                return Value.Replace("{ITEM_SEPARATION_VALUE}", this.ToStringSeparationValue);

            }

            else
                return base.ToString();
        }
    }
}
