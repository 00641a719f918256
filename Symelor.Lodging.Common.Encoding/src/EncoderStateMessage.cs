/*
 * Carries one encoder's identity, versions, state enums and client endpoint as a data contract;
 * the constructor and Initialize give the identity and state fields their starting values.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace Symelor.Lodging.Common.Encoding
{
    [System.Serializable]
    [DataContract]
    public class EncoderStateMessage
    {
        [DataMember]
        public eEncoderMessageType SymelorEncoderMessageType { get; set; }
        [DataMember]
        public int EncoderID { get; set; }
        [DataMember]
        [StringLength(17)]
        public string EcoderMACAddress { get; set; }
        [DataMember]
        public string EncoderVersion { get; set; }
        [DataMember]
        public string ClientServiceVersion { get; set; }
        [DataMember]
        public eEncoderConnectionState ConnectionState { get; set; }
        [DataMember]
        public eEncoderProcessingState ProcessingState { get; set; }
        [DataMember]
        public eEncoderTransactionState TransactionState { get; set; }
        [DataMember]
        public eEncoderRegistrationState RegistrationState { get; set; }
        [DataMember]
        public eEncoderConnectionType EncoderConnectionType { get; set; }
        [DataMember]
        [StringLength(255)]
        public string ClientMachineName { get; set; }
        [DataMember]
        public int ClientMachinePort { get; set; }
        [DataMember]
        public bool IsKeyPresent { get; set; }
        [DataMember]
        public bool IsHandHeldPresent { get; set; }


        /// <summary>
        /// Runs Initialize so every new instance starts with the same defaults that a later reset
        /// gives.
        /// </summary>
        public EncoderStateMessage()
        {
            Initialize();
        }

        /// <summary>
        /// Resets only the identity and state fields, so on a reused instance the versions,
        /// connection type, client name and port, and presence flags keep their earlier values.
        /// </summary>
        public void Initialize()
        {
            SymelorEncoderMessageType = eEncoderMessageType.Unknown;
            EncoderID = 0;
            EcoderMACAddress = string.Empty;
            ConnectionState = eEncoderConnectionState.Unknown;
            // Processing starts at Idle rather than Unknown, unlike the other state enums set
            // here.
            ProcessingState = eEncoderProcessingState.Idle;
            TransactionState = eEncoderTransactionState.Unknown;
            RegistrationState = eEncoderRegistrationState.Unknown;
        }
    }
}
