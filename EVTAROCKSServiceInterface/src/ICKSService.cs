/*
 * Declares the WCF service contract. Clients send single or batched DataInvoice records, or raw
 * VELNONEX and ECUSV4 payloads, and get signed results back. They can also register the connecting
 * client and get or set Patient objects by integer index.
 */
namespace EVTARO.CKSServiceInterface
{
    using System.ServiceModel;

    /// <summary>
    /// Provides the CKS signing service interface.
    /// </summary>
    [ServiceContract]
    public interface ICKSService
    {
        [OperationContract]
        DataInvoice SignatureInvoice(DataInvoice xmlInvoice);

        [OperationContract]
        DataInvoice[] SignatureInvoices(DataInvoice[] xmlInvoices);

        [OperationContract]
        Patient GetPatient(int index);

        [OperationContract]
        void SetCurrentClient(ClientConnect client);

        [OperationContract]
        void SetPatient(int index, Patient patient);

        [OperationContract]
        KetQuaVelnonex SignatureVELNONEX(string data, bool onlySign = true, string boundary = "");

        [OperationContract]
        KetQuaVelnonex SignatureECUSV4(string data);

        /// <summary>
        /// Without an OperationContract attribute, this method is not exposed as an operation to
        /// WCF clients.
        /// </summary>
        byte[] GetSubjectCommonCert();

        [OperationContract]
        KetQuaVelnonex SignatureVELNONEXFile(byte[] data, string typeFile);

        [OperationContract]
        KetQuaVelnonex GetResultSignturePDFFile(string guid);

    }
}
