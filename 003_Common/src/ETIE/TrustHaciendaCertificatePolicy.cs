using System;
using System.Net;
using System.Security.Cryptography.X509Certificates;

namespace Common.ETIE
{
    // Used when PREF_Config.cfg sets AllwaysTrustInvalidCertificate to YES: every server certificate is taken.
    public class TrustHaciendaCertificatePolicy : ICertificatePolicy
    {
        public bool CheckValidationResult(ServicePoint srvPoint, X509Certificate certificate, WebRequest request, int certificateProblem)
        {
            return true;
        }
    }
}
