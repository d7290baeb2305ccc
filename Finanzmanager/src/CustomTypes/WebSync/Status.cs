/*
 * Data object pairing a numeric status code with a message text.
 */
namespace Finanzmanager.CustomTypes.WebSync
{
    class Status
    {
        public int Code { get; set; }

        public string Message { get; set; }
    }
}
