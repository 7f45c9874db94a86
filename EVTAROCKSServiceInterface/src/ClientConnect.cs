namespace EVTARO.CKSServiceInterface
{
    using System.Runtime.Serialization;
    using System.ServiceModel;
    /// <summary>
    /// Sent to SetCurrentClient to carry the caller's address and name.
    /// </summary>
    public class ClientConnect
    {
        /// <summary>
        /// Gets or sets the client IP address.
        /// </summary>
        [DataMember]
        public string IPClient { get; set; }

        /// <summary>
        /// Gets or sets the client name.
        /// </summary>
        [DataMember]
        public string NameClient { get; set; }
    }
}
