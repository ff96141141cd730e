/*
 * Declares server calls for checking certificates and for dealer wireless licenses. Every member
 * takes the caller's session authentication info first, and results beyond the return value come
 * back through ref parameters.
 */
using EVVETIA.EPLEX.BLayer.EPLEXTools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
	public interface IEPLEXCertificateValidation
	{
       
		/// <summary>
		/// Returns an int, while the certificate status, error code and key data with its size come
		/// back by ref.
		/// </summary>
		int   ValidateCertificate ( CSessionAuthenticationInfo sessionInfo, 
			ref byte[] endCert1, 
			uint endCertSize,
			bool revocationCheckingOnly,
			ref uint CertStatus,
			ref uint ErrorCode,
			ref byte [] PKeyData,
			ref uint PKeySize );

		bool ValidateWirelessLicense(
			CSessionAuthenticationInfo sessionInfo, 
			string	strDealerID, 
			string	strDealerLicense );

		bool GenerateWirelessLicense(
			CSessionAuthenticationInfo sessionInfo, 
			string	strDealerID, 
			ref	string	strDealerLicense) ;

		bool GetWirelessLicense(
			CSessionAuthenticationInfo sessionInfo, 
			ref string strWirelessLicense, 
			ref bool bWirelessEnabled) ;

	} // end of IEPLEXCertificateValidation
}
