/*
 * Builds a WCF channel from the CKSService endpoint in the client config and registers this
 * machine as the client. It prints the subject of the certificate the gateway returns, or "(none)"
 * for null, then has the text signed and prints the result's code and XML.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using EVTARO.CKSServiceInterface;

// A client of the signing gateway: names itself, reads the chosen certificate and has a text signed.
class Program
{
    static void Main(string[] args)
    {
        string text = args.Length > 0 ? args[0] : "HEADER|DETAILS|SUMMARY";
        ChannelFactory<ICKSService> factory = new ChannelFactory<ICKSService>("CKSService");
        ICKSService service = factory.CreateChannel();

        service.SetCurrentClient(new ClientConnect { NameClient = Environment.MachineName, IPClient = "127.0.0.1" });
        byte[] raw = service.GetSubjectCommonCert();
        Console.WriteLine("Certificate: " + (raw == null ? "(none)" : new X509Certificate2(raw).Subject));

        KetQuaVelnonex result = service.SignatureVELNONEX(text, true, "");
        Console.WriteLine("Code: " + result.Code);
        Console.WriteLine(result.XmlContent);
        factory.Close();
    }
}
