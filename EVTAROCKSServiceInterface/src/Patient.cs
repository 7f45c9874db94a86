/*
 * Defines the Patient data contract that the service's GetPatient and SetPatient operations
 * exchange by index.
 */
namespace EVTARO.CKSServiceInterface
{
    using System.Runtime.Serialization;
    using System.ServiceModel;
    [DataContract]
    public class Patient
    {

        [DataMember]
        public string FirstName { get; set; }
        [DataMember]
        public string LastName { get; set; }
    }
}
