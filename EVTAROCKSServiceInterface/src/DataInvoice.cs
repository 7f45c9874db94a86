namespace EVTARO.CKSServiceInterface
{
    using System.Runtime.Serialization;
    using System.ServiceModel;
    /// <summary>
    /// Provides the transmitted invoice data type.
    /// </summary>
    [DataContract]
    public class DataInvoice
    {
        /// <summary>
        /// Gets or sets the XML contents of the invoice.
        /// </summary>
        [DataMember]
        public string XmlContent { get; set; }

        /// <summary>
        /// Gets or sets the client ID.
        /// </summary>
        [DataMember]
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the status.
        /// </summary>
        [DataMember]
        public int Status { get; set; }
    }
}
