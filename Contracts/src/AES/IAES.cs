namespace Contracts.AES {
    /// <summary>
    /// Encrypts text with a master password. Output from ConvertStringToAES is meant to be passed
    /// back to ConvertAESToString with the same password.
    /// </summary>
    public interface IAES {
        /// <summary>
        /// Diese Methode verschlüsselt die gegebene Zeichenkette mit einem Master Passwort
        /// </summary>
        /// <param name="Text">Text der verschlüsselt werden soll</param>
        /// <param name="MasterPassword">Das Master Passwort für die Verschlüsselung</param>
        /// <returns>Eine AES verschlsselte Zeichenkette als String</returns>
        string ConvertStringToAES( string Text, string MasterPassword );

        /// <summary>
        /// Diese Methode entschlüsselt die gegebene Zeichenkette mit einem Master Passwort
        /// </summary>
        /// <param name="AESString">Ein AES verschlüsselte Zeichenkette als String</param>
        /// <param name="MasterPassword">Das Master Passwort zur Entschlüsselung</param>
        /// <returns>Es wird ein unverschlüsselter Text zurück gegeben</returns>
        string ConvertAESToString( string AESString, string MasterPassword );
    }
}
