using System;
using Common.ConvertClasses;

namespace Common.ETIE
{
    // Declarations only, so that the program builds: the ETIE client and its behaviour are issue 5's.

    public class SpecialistLogin
    {
        public String Username;
        public String Password;
    }

    public class ServiceTicket
    {
        public Int32 ResponseCode;
        public String ResponseMessage;
        public String SessionKey;
        public String SessionRole;
        public String Expiration;
        public String UserName;
        public String UserType;
    }

    public class Response
    {
        public String ResponseCode;
        public String ResponseMessage;
        public String ReceiptNumber;
    }

    public class ETIEengine
    {
        public ETIEengine(WConfig cfg)
        {
        }

        public void SetClientInfo(String xml, String form)
        {
            throw new NotImplementedException("Sending is issue 5.");
        }

        public ServiceTicket Login(SpecialistLogin login)
        {
            throw new NotImplementedException("Sending is issue 5.");
        }

        public Response Upload(ServiceTicket ticket)
        {
            throw new NotImplementedException("Sending is issue 5.");
        }
    }
}
