/*
 * Data object for a tag with an ID and a name; Decrypt replaces the encrypted Name in place with
 * its decrypted text, using OpenSSL and the Surrogate.
 */
using Finanzmanager.AES;

namespace Finanzmanager.CustomTypes.WebSync
{
    class Tag
    {
        public int Id { get; set; }

        public string Name { get; set; }


        public void Decrypt(string Surrogate)
        {
            Finanzmanager.AES.OpenSSL openSSL = new Finanzmanager.AES.OpenSSL(Surrogate);

            this.Name = openSSL.Decrypt(this.Name);
        }
    }
}
