// Stand-in for the maker's licence component (VALRETIATools_Licenses, not to be had here): there is
// no licence server, so every check refuses.
namespace VALRETIATools_Licenses
{
    public enum eLicenseForm { Invalid = 0, Normal = 1, Trial = 2, Company = 3 }

    public static class LicenseCheck
    {
        /// <summary>The licence form of the product; here always Invalid, with the reason in errorText.</summary>
        public static eLicenseForm CheckLicense(string product, ref int daysLeft, ref int licenseCount, ref string errorText)
        {
            daysLeft = 0;
            licenseCount = 0;
            errorText = "No licence server reached for " + product;
            return eLicenseForm.Invalid;
        }
    }
}
