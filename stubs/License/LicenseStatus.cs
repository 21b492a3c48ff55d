// Stand-in for the maker's licence validation library (License.Validation). The licence server
// is not rebuilt: validation always answers that there is no licence.
namespace License.Validation
{
	public struct LicenseStatus
	{
		public LicenseStatus(LicenseStatusCode status)
		{
			Status = status;
		}

		public LicenseStatusCode Status { get; }

		/// <summary>Asks the licence server for the activation's status; this stand-in always refuses.</summary>
		public static LicenseStatus Validate(string activationId) => new LicenseStatus(LicenseStatusCode.None);

		public enum LicenseStatusCode { None, Invalid, InvalidOEMSigned, Expired, Transfer }
	}
}
