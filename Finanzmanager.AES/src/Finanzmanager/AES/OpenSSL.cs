/*
 * Encrypts and decrypts strings with AES in CBC mode, exchanging ciphertext as Base64. Both
 * directions build a 32-byte key through GetPasswordBytes from a per-call password or the
 * constructor's default. They take the IV from a per-call string or from the instance's stored
 * one. Any exception inside Encrypt or Decrypt is caught and an empty string returned, so callers
 * cannot tell a failure from an empty plaintext.
 */
#nullable enable

using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Finanzmanager.AES
{
    public class OpenSSL:IDisposable
    {
        private bool disposedValue = false;
        private string IV { get; set; } = "IV_PLACEHOLDER16";
        private string DefaultCode { get; set; } = "KEY_PLACEHOLDER_0123456789ABCDEF";
        private string FillUp = "FILLUP_PLACEHOLDER_0123456789ABC";

        /// <summary>
        /// Null arguments keep the built-in defaults. Values given here become the fallback for
        /// every later Encrypt or Decrypt call that passes null for that argument.
        /// </summary>
        public OpenSSL(string? Password = null, string? IV = null)
        {
            if(Password != null)
            {
                this.DefaultCode = Password;
            }
            if(IV != null)
            {
                this.IV = IV;
            }
        }

        public string Encrypt(string PlainText, string? Password = null, string? IV = null)
        {
            try
            {
                var AES = Aes.Create();
                AES.Mode = CipherMode.CBC;
                AES.Key = this.GetPasswordBytes(Password);
                // A caller-supplied IV is cut to its first 16 UTF-8 bytes, and one shorter than 16
                // bytes makes this assignment throw, so Encrypt returns empty. The stored IV is
                // used without truncation, so it must encode to exactly 16 bytes.
                AES.IV = IV == null ? Encoding.UTF8.GetBytes(this.IV) : Encoding.UTF8.GetBytes(IV).Take(16).ToArray();

                var MemoryStream = new MemoryStream();
                var Crypto = AES.CreateEncryptor();
                var CryptoStream = new CryptoStream(MemoryStream, Crypto, CryptoStreamMode.Write);

                try
                {
                    var PlainTextBytes = Encoding.UTF8.GetBytes(PlainText);

                    CryptoStream.Write(PlainTextBytes, 0, PlainTextBytes.Length);

                    // Writes the final padded block; without this call the last partial block
                    // would be missing from MemoryStream when ToArray reads it.
                    CryptoStream.FlushFinalBlock();

                    var CipherBytes = MemoryStream.ToArray();

                    MemoryStream.Close();
                    CryptoStream.Close();

                    return Convert.ToBase64String(CipherBytes, 0, CipherBytes.Length);
                }
                catch (Exception)
                {
                    throw;
                }
            }
            catch (Exception)
            {
                // Reached on any failure, including key or IV assignment, so the exception never
                // reaches the caller.
                return string.Empty;
            }
        }

        public string Decrypt(string Encrypted, string? Password = null, string? IV = null)
        {
            try
            {
                var AES = Aes.Create();
                AES.Mode = CipherMode.CBC;
                AES.Key = this.GetPasswordBytes(Password);
                AES.IV = IV == null ? Encoding.UTF8.GetBytes(this.IV) : Encoding.UTF8.GetBytes(IV).Take(16).ToArray();

                var PlainText = string.Empty;

                var MemoryStream = new MemoryStream();
                var Crypto = AES.CreateDecryptor();
                var CryptoStream = new CryptoStream(MemoryStream, Crypto, CryptoStreamMode.Write);
                
                try
                {
                    // Invalid Base64 throws here, and a wrong key or IV usually fails padding
                    // removal at FlushFinalBlock; either way Decrypt returns an empty string.
                    var EncryptedBytes = Convert.FromBase64String(Encrypted);

                    CryptoStream.Write(EncryptedBytes, 0, EncryptedBytes.Length);

                    CryptoStream.FlushFinalBlock();

                    var PlainTextBytes = MemoryStream.ToArray();

                    PlainText = Encoding.UTF8.GetString(PlainTextBytes, 0, PlainTextBytes.Length);
                }
                catch (Exception)
                {
                    throw;
                }
                finally
                {
                    // Runs on both success and failure, before the outer catch turns any exception
                    // into an empty result.
                    MemoryStream.Close();
                    CryptoStream.Close();
                }

                return PlainText;
            }
            catch (System.Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Builds the AES key from the password's ASCII bytes, truncated or padded to exactly 32
        /// bytes, so AES always runs with a 256-bit key. Padding appends FillUp characters in order
        /// from index 0, one byte per loop pass. For example, a 10-character password gets
        /// FillUp[0] through FillUp[21] appended, giving 10 + 22 = 32 bytes. Characters outside
        /// ASCII encode as '?' bytes.
        /// </summary>
        private byte[] GetPasswordBytes(string? Password)
        {
            if (Password == null)
            {
                Password = this.DefaultCode;
            }

            var PasswordBytes = Encoding.ASCII.GetBytes(Password);

            if (PasswordBytes.Length < 32)
            {
                var Counter = 0;

                while (PasswordBytes.Length < 32)
                {
                    var NewPasswordBytes = new byte[PasswordBytes.Length + 1];

                    PasswordBytes.CopyTo(NewPasswordBytes, 0);

                    Encoding.ASCII.GetBytes(this.FillUp[Counter].ToString()).CopyTo(NewPasswordBytes, PasswordBytes.Length);

                    PasswordBytes = NewPasswordBytes;

                    Counter++;
                }
            }
            else
            {
                PasswordBytes = PasswordBytes.Take(32).ToArray();
            }

            return PasswordBytes;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposedValue)
            {
            }
            this.disposedValue = true;
        }

        /// <summary>
        /// Only sets disposedValue; Encrypt and Decrypt never read it.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
