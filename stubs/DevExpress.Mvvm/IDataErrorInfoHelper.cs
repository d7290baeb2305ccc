// Stand-in for DevExpress.Mvvm (DevExpress is not served here): the IDataErrorInfo helper, which
// reports the DataAnnotations validation errors of one property.
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;

namespace DevExpress.Mvvm
{
    public static class IDataErrorInfoHelper
    {
        public static string GetErrorText(object Owner, string PropertyName)
        {
            var lProperty = Owner.GetType().GetProperty(PropertyName);
            if (lProperty == null) { return string.Empty; }

            var lResults = new List<ValidationResult>();
            var lContext = new ValidationContext(Owner) { MemberName = PropertyName };
            Validator.TryValidateProperty(lProperty.GetValue(Owner, null), lContext, lResults);
            return string.Join(" ", lResults.Select(r => r.ErrorMessage));
        }
    }
}
