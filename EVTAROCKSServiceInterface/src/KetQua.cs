/*
 * Defines a serializable WCF result that carries byte content and a string code.
 */
namespace EVTARO.CKSServiceInterface
{
    using System.Runtime.Serialization;
    using System.ServiceModel;
    [DataContract]
    public class KetQua
    {
        [DataMember]
        public byte[] Content { get; set; }

        [DataMember]
        public string Code { get; set; }
    }
}
