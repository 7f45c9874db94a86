/*
 * Declares a WCF service contract, ICKSService, and the data contracts that carry its arguments
 * and results across the wire. The DataContract classes are plain property bags, each property
 * backed by a private field. The operations take an invoice, patient data, a raw byte array or a
 * string plus option flags, and return either the same DataInvoice type or a result type that
 * pairs a string Code with the payload. No call order or shared state is declared in the contract
 * itself.
 */
namespace EVTARO.CKSServiceInterface
{
    using System.ServiceModel;
    using System.Runtime.Serialization;
    using System;

    /// <summary>
    /// Serves as both input and output of the invoice operations, so a caller can match a returned
    /// item to its request by Id.
    /// </summary>
    [DataContract]
    public class DataInvoice
    {
        private string xmlContent;
        private string id;
        /// <summary>
        /// Being an int, Status reads 0 whenever no value was set.
        /// </summary>
        private int status;
        [DataMember]
        public string XmlContent
        {
            get { return xmlContent; }
            set { xmlContent = value; }
        }

        [DataMember]
        public string Id
        {
            get { return id; }
            set { id = value; }
        }

        [DataMember]
        public int Status
        {
            get { return status; }
            set { status = value; }
        }
    }

    [DataContract]
    public class Patient
    {
        private string firstName;
        private string lastName;
        [DataMember]
        public string FirstName
        {
            get { return firstName; }
            set { firstName = value; }
        }

        [DataMember]
        public string LastName
        {
            get { return lastName; }
            set { lastName = value; }
        }
    }

    /// <summary>
    /// Result of the byte-array operations, pairing a string Code with binary Content.
    /// </summary>
    [DataContract]
    public class KetQua
    {
        /// <summary>
        /// The DataContractSerializer writes a byte array as base64 text in the XML message.
        /// </summary>
        private byte[] content;
        private string code;
        [DataMember]
        public string Code
        {
            get { return code; }
            set { code = value; }
        }

        [DataMember]
        public byte[] Content
        {
            get { return content; }
            set { content = value; }
        }
    }

    /// <summary>
    /// Same Code-plus-payload shape as KetQua, but the payload is XML text rather than bytes.
    /// </summary>
    [DataContract]
    public class KetQuaVelnonex
    {
        private string xmlContent;
        private string code;
        [DataMember]
        public string Code
        {
            get { return code; }
            set { code = value; }
        }

        [DataMember]
        public string XmlContent
        {
            get { return xmlContent; }
            set { xmlContent = value; }
        }
    }

    public class ClientConnect
    {
        private string ipClient;
        private string nameClient;
        [DataMember]
        public string IPClient
        {
            get { return ipClient; }
            set { ipClient = value; }
        }

        [DataMember]
        public string NameClient
        {
            get { return nameClient; }
            set { nameClient = value; }
        }
    }

    [ServiceContract()]
    public interface ICKSService
    {
        #region Ca nhan
        [OperationContract()]
        DataInvoice SignatureInvoice(DataInvoice xmlInvoice);
        /// <summary>
        /// Batch form of SignatureInvoice, taking and returning arrays of the same DataInvoice
        /// type.
        /// </summary>
        [OperationContract()]
        DataInvoice[] SignatureInvoices(DataInvoice[] xmlInvoices);
        //Lay thong tin benh nhan
        [OperationContract()]
        Patient GetPatient(int index);
        [OperationContract()]
        void SetCurrentClient(ClientConnect client);
        [OperationContract()]
        void SetPatient(int index, Patient patient);
        #endregion

        #region Doanh nghiep
        [OperationContract()]
        KetQua SignatureCloufdOffice_TBNT(byte[] data);

        /// <summary>
        /// The optional flags and boundary have C# defaults here, so callers may omit them.
        /// </summary>
        [OperationContract()]
        KetQuaVelnonex SignatureVELNONEX(string data,Boolean onlySign = true,String boundary="");

        [OperationContract()]
        KetQua SignatureOffice(byte[] data,string type_file);

        [OperationContract()]
        KetQua SignatureEBH(byte[] data, string type_file,Boolean isGiayBN = false, Boolean isDK = false,String HeThongBHXH = "VN");

        [OperationContract()]
        byte[] GetSubjectCommonCert();

        [OperationContract()]
        KetQua SignaturePdf(byte[] data, bool withConfig = true);
        [OperationContract()]
        KetQua SignatureXML(byte[] data);
        #endregion
    }
}
