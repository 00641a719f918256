/*
 * Holds the fields of a key-encoding response with constructor defaults, and a Clone that copies
 * every array field so the copy and the original can be changed independently.
 * CSessionAuthenticationInfo holds login session data and gets its defaults through the Init call
 * made by CBaseWorkingClass's constructor.
 */
using System;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
	[Serializable]
	public class KeyMsgResponse
	{
		public eMainFaultReasons eFaulReason = eMainFaultReasons.NoFault;
		public eDetailEncoderFaultReasons eEncoderFaultReason = eDetailEncoderFaultReasons.Undefined;
		public uint uiPMSID;
		public uint uiSRC;
		public uint uiGRC;
		public uint uiErrorCode;
		public string sClearTextMessage = string.Empty;
		public string sKeyInstance = string.Empty;
		public string sKeyID = string.Empty;
		public string sPMSWorkstationID = string.Empty;
		/// <summary>
		/// Despite the prefix this is a string; the constructor resets it to "0".
		/// </summary>
		public string uiKeyCoderID = "0";
		public long uiReservationID;
		public uint uiTransactionID;
		public byte[] KeycardGUID;
		public bool EncoderReady;
		public eRFIDEncodingTypes RFIDEncodingType;
		public uint RFIDAccessRights;
		public string[] SecKeysRightsBuffer;
		public string sKeyBuffer = string.Empty;
		public bool bDeliverToPMS;
		public bool bDeliverToPMSRFID;
		public bool bDeliverToPhone;
		public string VIPMemberNo = string.Empty;
		public uint QualifierID;
		public byte[] ElevatorMask;
		public byte[] VariableKey6BytesList;
		public byte[] CommonArea;
		public byte[] TimeZone;
		public byte[] CredentialInfo;
		public string sUID = string.Empty;
		public string externalRefNo = string.Empty;
		public string ResponseMsg = string.Empty;
		public long PMSTransactionID = -1;
		public string EncoderID = string.Empty;
		public string RoomNbr = string.Empty;
		public eTokenKeyServiceTypes KeyTokenRequested = eTokenKeyServiceTypes.TokenKeyUnknown;

		/// <summary>
		/// Repeats most field initializers; SecKeysRightsBuffer is the one array created here, with
		/// two null entries, while the byte array fields stay null.
		/// </summary>
		public KeyMsgResponse()
		{
			uiPMSID = 0;
			uiSRC = 0;
			uiGRC = 0;
			uiErrorCode = 0;
			sClearTextMessage = string.Empty;
			sKeyInstance = string.Empty;
			sKeyID = string.Empty;
			sPMSWorkstationID = string.Empty;
			uiKeyCoderID = "0";
			uiReservationID = 0;
			uiTransactionID = 0;
			eFaulReason = eMainFaultReasons.NoFault;
			eEncoderFaultReason = eDetailEncoderFaultReasons.Undefined;
			sKeyBuffer = string.Empty;
			PMSTransactionID = -1;
			sUID = string.Empty;
            SecKeysRightsBuffer = new string[2];
		}
        /// <summary>
        /// MemberwiseClone copies value fields and shares strings, which cannot change; each array
        /// is then replaced by its own copy. Array.Clone is shallow, which is enough here because
        /// the elements are bytes or strings.
        /// </summary>
        public object Clone()
        {
            KeyMsgResponse ctemp = (KeyMsgResponse)this.MemberwiseClone();
            ctemp.KeycardGUID = CloneArray(KeycardGUID);
            ctemp.SecKeysRightsBuffer = CloneArray(SecKeysRightsBuffer);
            ctemp.ElevatorMask = CloneArray(ElevatorMask);
            ctemp.VariableKey6BytesList = CloneArray(VariableKey6BytesList);
            ctemp.CommonArea = CloneArray(CommonArea);
            ctemp.TimeZone = CloneArray(TimeZone);
            ctemp.CredentialInfo = CloneArray(CredentialInfo);
            return ctemp;
        }
        /// <summary>
        /// A null source gives null, so unset arrays such as KeycardGUID stay null in the copy
        /// instead of throwing.
        /// </summary>
        private static T[] CloneArray<T>(T[] source)
        {
            return source == null ? null : (T[])source.Clone();
        }
    }
    [Serializable]
    public class CSessionAuthenticationInfo : CBaseWorkingClass
    {
        public UInt32 OperatorID { get; set; }
        public eUserRole UserRole { get; set; }
        public ulong ClientType { get; set; }
        public ulong SessionTicket { get; set; }
        public String WebSessionID { get; set; }
        public UInt32 SiteID { get; set; }
        public string Workstation { get; set; }
        public string LoginName { get; set; }
        public string EMail { get; set; }
        public DateTime LastLoggedIN { get; set; }
        public UInt32 ProfileID { get; set; }
        public UInt32 idleTimeOut { get; set; }
        public String PMSWS_UserName { get; set; }
        public String PMSWS_Pswd { get; set; }

        /// <summary>
        /// Runs from the base constructor, which stores the true result in Initialized; properties
        /// not set here keep their defaults, null for strings and zero for numbers.
        /// </summary>
        public override bool Init()
        {
            UserRole = eUserRole.None;
            LastLoggedIN = new DateTime(2000, 1, 1, 0, 0, 0);
            return true;
        }


    }

}
