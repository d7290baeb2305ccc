/*
 * Checks the program's two encryption helpers by round trips. The IAES converter must give the
 * plain text back only with the password it was encrypted with. OpenSSL must decrypt its own
 * output, both with the three-argument calls and with the one-argument overloads.
 */
using Finanzmanager.Contracts.AES;
using Xunit;

namespace Finanzmanager.Tests
{
    public class AESTests
    {
        [Fact]
        public void ConverterRoundTripsWithTheMasterPasswordOnly()
        {
            IAES lAES = new Finanzmanager.AES.Converter();
            string lEncrypted = lAES.ConvertStringToAES("DE12 3456 7890", "master");

            Assert.NotEqual("DE12 3456 7890", lEncrypted);
            Assert.Equal("DE12 3456 7890", lAES.ConvertAESToString(lEncrypted, "master"));
            // A wrong password must not throw. It must return text other than the original, since
            // an exception would fail the test here.
            Assert.NotEqual("DE12 3456 7890", lAES.ConvertAESToString(lEncrypted, "other"));
        }

        [Fact]
        public void OpenSSLRoundTripsWithPasswordAndIV()
        {
            using (var lOpenSSL = new Finanzmanager.AES.OpenSSL())
            {
                string lEncrypted = lOpenSSL.Encrypt("geheim", "password", "PASSPHRASE_PLACEHOLDER");

                Assert.Equal("geheim", lOpenSSL.Decrypt(lEncrypted, "password", "PASSPHRASE_PLACEHOLDER"));
                // The one-argument Encrypt and Decrypt must agree with each other without any
                // password being passed in.
                Assert.Equal("geheim", lOpenSSL.Decrypt(lOpenSSL.Encrypt("geheim")));
            }
        }
    }
}
