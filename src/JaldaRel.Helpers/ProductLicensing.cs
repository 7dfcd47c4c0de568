using System;
using JaldaRel.Licensing.Wrapper;
using JaldaRel.Log;

namespace JaldaRel.Helpers
{
    public enum Activationstatus
    {
        Trial,
        Registered,
        Free,
        EnterpriseVersion
    }

    /// <summary>
    /// The product's licence state, as the licence library reports it through the 001 wrapper.
    /// </summary>
    public static class ProductLicensing
    {
        /// <summary>
        /// Working modes 1, 2 and 3 are an activated, a free and an enterprise licence. Any other
        /// mode, or a library that cannot be reached, leaves the product unlicensed: Trial.
        /// </summary>
        public static Activationstatus ActivationStatus()
        {
            try
            {
                switch (new CLib4Team().GetWorkingMode())
                {
                    case 1:
                        return Activationstatus.Registered;
                    case 2:
                        return Activationstatus.Free;
                    case 3:
                        return Activationstatus.EnterpriseVersion;
                    default:
                        return Activationstatus.Trial;
                }
            }
            catch (Exception ex)
            {
                FTLog.Error(ex);
                return Activationstatus.Trial;
            }
        }
    }
}
