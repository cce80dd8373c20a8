namespace XLstatLicenseManager.Models
{
    /// <summary>The product's installation.</summary>
    public class InstallationModel
    {
        public InstallationModel(string rootFolder)
        {
            RootFolder = rootFolder;
        }

        /// <summary>The folder the product is installed in.</summary>
        public string RootFolder { get; }
    }
}
