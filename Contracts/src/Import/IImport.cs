/*
 * Declares reading an MT940 statement file, named by a string, into a DataTable.
 */
using System.Data;

namespace Contracts.Import {
    public interface IImport {
        DataTable ReadMT940( string File );
    }
}
