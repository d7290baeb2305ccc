using System;

namespace Finanzmanager.Contracts.AES
{
    /// <summary>
    /// AES-Verschlüsselung
    /// </summary>
    public interface IAES
    {
        /// <summary>
        /// Verschlüsselt einen String in einen AESString
        /// </summary>
        /// <param name="Text">Textstring</param>
        /// <param name="MasterPassword">Masterpasswort</param>
        /// <returns>AES-String</returns>
        string ConvertStringToAES(string Text, string MasterPassword);
        /// <summary>
        /// Entschlüsselt einen AESString in einen String
        /// </summary>
        /// <param name="AESString">AESString</param>
        /// <param name="MasterPassword">Masterpasswort</param>
        /// <returns>Textstring</returns>
        string ConvertAESToString(string AESString, string MasterPassword);
    }
}
