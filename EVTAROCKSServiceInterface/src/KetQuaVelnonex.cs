namespace EVTARO.CKSServiceInterface
{
    using System.Runtime.Serialization;
    using System.ServiceModel;
    /// <summary>
    /// Returned by every VELNONEX signing operation and by GetResultSignturePDFFile.
    /// </summary>
    [DataContract]
    public class KetQuaVelnonex
    {
        /// <summary>
        /// XML Base64
        /// </summary>
        [DataMember]
        public string XmlContent { get; set; }

        [DataMember]
        public string Code { get; set; }

        [DataMember]
        public string StrCert { get; set; }
    }
}
