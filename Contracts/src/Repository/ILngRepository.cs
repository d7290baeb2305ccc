/*
 * Declares a store of strings keyed first by owner control and then by control name, held in the
 * nested Container dictionary. GetValue also takes a DefaultContent string.
 */
using System.Collections.Generic;

namespace Contracts.Repository {
    public interface ILngRepository {
        Dictionary<string, Dictionary<string, string>> Container { get; set; }

        void SetValue( string OwnerControl, string ControlName, string Content );

        string GetValue( string OwnerControl, string ControlName, string DefaultContent );
    }
}
