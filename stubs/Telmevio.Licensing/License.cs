// Stand-in for the licence library Telmevio.Licensing that the Explorer extension checks before it
// connects. There is no licence server here: it always refuses, and no key is accepted.
namespace Telmevio.Licensing
{
    public class License
    {
        private readonly int _productId;

        public License(int productId)
        {
            _productId = productId;
        }

        public string LicensedTo => string.Empty;

        public string Status => $"No valid licence for product {_productId}";

        public bool Register(string key)
        {
            return false;
        }

        public bool IsLicensed()
        {
            return false;
        }
    }
}
