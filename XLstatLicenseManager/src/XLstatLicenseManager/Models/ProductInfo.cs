/*
 * Constant product identifiers: name, registry key name, license portal host, command-line tool
 * name and numeric id.
 */
namespace XLstatLicenseManager.Models
{
    public static class ProductInfo
    {
        public const string Name = "CYDAZO";
        public const string RegKeyName = "CYDAZO";
        public const string LicensePortal = "activation.norrelor.com";
        public const string CmdToolName = "xrlc";
        public const int productId = 1;
    }
}
