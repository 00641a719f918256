/*
 * Holds the fields of a VIP command message and converts them to and from Zigbee attributes.
 * MapFromAttributs fills the fields from received attribute IDs and records which command arrived,
 * while MapToAttributs emits an attribute only when the current VIPCommand calls for it. Because
 * m_eVIPCommand decides which attributes get encoded, it must be set before encoding. Static
 * helpers turn DataTable rows into relay bit masks and a 32-bit key-level mask, and other methods
 * parse a key string into 17 key bytes or patch pass bits and the trailing checksum byte through a
 * crypto service. Byte-array property setters copy their input and silently ignore a null value or
 * a wrong length.
 */
using System;
using System.Runtime.InteropServices;

using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
	/// <summary>
	/// A VIP checkIn and checkOut command is exchanged between a zigbee controller and property management system to provide Bluetooth keys to VIPs.
	/// </summary>

	[Serializable]
	public class XDHSP_MessengerVIPCommand : XDHSP
	{
		/// <summary>
		/// Starts as VIPCmdNone in m_eVIPCommand; MapFromAttributs switches it according to the
		/// attribute received, and MapToAttributs reads it to choose which attributes to emit.
		/// </summary>
		public enum eVIPCommand
		{
			VIPCmdAdd						= 0,
			VIPCmdUpdate					= 1,
			VIPCmdDelete					= 2,
			VIPCmdClearList					= 3,
			VIPCmdSetFloorLockDown			= 4,
			VIPCmdGetFloorLockDownStatus	= 5,
			VIPCmdFloorLockDownStatus		= 6,
			VIPCmdExtendedKeyUpdate			= 7,
			VIPCmdNone						= 8
		}

		/// <summary>
		/// Single-bit flags that are ORed together into m_VIPOptions; AddVIPOption sets them and
		/// GetVIPOptionsList splits them back out.
		/// </summary>
		public enum eVIPOptions
		{
			NoOptions						= 0x0000,
			ProcessImmediately				= 0x0001,
			WaitForCheckinResponse			= 0x0002,
			AccessKeyProvidedOnCheckINSuccessful = 0x0004,
			VIPSetFirstUse					= 0x0008,
			EncodeONLocalSector				= 0x0010
		}

		/// <summary>
		/// These values occupy bits 24 to 26, clear of the eVIPOptions bits 0 to 4.
		/// </summary>
		public enum eVIPServerStatus
		{
			CheckedInSuccessful				= 0x1000000,
			CheckedInFail					= 0x2000000,
			AccessKeyProvided				= 0x4000000
		}

		/// <summary>
		/// Attribute IDs that both map methods switch on; ClassAttributeEnumType returns all of
		/// them.
		/// </summary>
		public enum eZigbeeVIPCommandAttributes
		{
			AddVIP_ID				= 4096,	// 0x1000
			KeyString				= 4097, // 0x1001
			ExpireAt				= 4098, // 0x1002
			UpdateVIP_ID			= 4099, // 0x1003
			SetElevatorMask			= 4100, // 0x1004
			VIPOptions				= 4101, // 0x1005
			DeleteVIP_ID			= 4102, // 0x1006
			ClearVIPList			= 4103, // 0x1007
			SetFloorLockdown		= 12288,// 0x3000
			FloorLockdownMask		= 12289,// 0x3001
			GetFloorLockdownStatus	= 12290,// 0x3002
			FloorLockdownStatus		= 12291,// 0x3003
			ExtendedKeyUpdate		= 16640,// 0x4100
			KeyDataElevatorMask		= 16641	// 0x4101
		}

		/// <summary>
		/// A relay's bit index is (group - 1) * 8 + (relay - 1), so group 42, relay 8 gives index
		/// 335, the last bit of a 42 * 8 = 336-bit mask, which is 42 bytes.
		/// </summary>
		public static int MaxRelaysGroups = 42;
		public static int MaxRelays = 8;
		public static int RELAY_MASK_SIZE = 42;
		
		private byte[]	m_VIP_ID = null;
		private byte[]	m_KeyData = null;
		private byte[]	m_ElevatorMask = null;
		/// <summary>
		/// Stores the value produced by ConvertDateTimeToZCL, not a DateTime; ExpireAtSeconds
		/// exposes it raw.
		/// </summary>
		private UInt32	m_ExpireAt = 0;
		/// <summary>
		/// Bitwise OR of eVIPOptions flags; a VIPOptions attribute that is received replaces it
		/// completely.
		/// </summary>
		private UInt32	m_VIPOptions = 0;
		private UInt32	m_SetFloorLockDown = 0;
		private UInt32	m_GetFloorLockDownStatus = 0;
		private	byte[]	m_FloorLockDownMask = null;
		private UInt16	m_ExtendedKeyUpdate = 0;
		private byte[]	m_KeyDataElevatorMask = null;
		
		/// <summary>
		/// Returns every eZigbeeVIPCommandAttributes value, which are the same IDs the two map
		/// methods switch on.
		/// </summary>
		protected override Array ClassAttributeEnumType()
		{
			eZigbeeVIPCommandAttributes pi = new eZigbeeVIPCommandAttributes();
			return Enum.GetValues(pi.GetType());
		}

		/** Create a new VIP command that is to be sent / or received to clients.
		  *  @param eZigbeeMessageID : The vip command specific messages for zigbee.
		  */ 
		public XDHSP_MessengerVIPCommand( eMessageClass eMessageID) : base(eMessageID ,eWirelessTechnology.Messenger) {
			Init();
		}

		protected override void Init() {
			base.Init ();
		}

		/// <summary>
		/// While this is VIPCmdNone, the only attributes that pass their checks in MapToAttributs
		/// are ExpireAt, VIPOptions and, if key data is set, KeyString.
		/// </summary>
		private eVIPCommand			m_eVIPCommand = eVIPCommand.VIPCmdNone;

		public byte[] VIP_ID {
			get { 
				return m_VIP_ID;
			}

			// Copies values of 13 or more bytes; a null or shorter value is ignored and the
			// previous ID is kept.
			set {
				if ((value != null) && (value.Length >= 13)) {
					m_VIP_ID = new Byte[value.Length];
					value.CopyTo(m_VIP_ID, 0);
				}
			}
		}

		/// <summary>
		/// Reads three numbered sections, each a one-character marker ('1', '2', '3') followed by a
		/// 3-digit length. The first marker is at index 15, and each later marker comes right after
		/// the previous section's data. The third section must be exactly 34 hex characters long.
		/// Those characters are swapped in pairs, decoded into 17 bytes and reversed in order; for
		/// example "A1B2" becomes "1A2B", then 0x1A 0x2B, then 0x2B 0x1A. Exceptions from Substring
		/// or Convert are not caught here.
		/// </summary>
		public bool LoadKeyDataFromIRSResponse(string NorravioKeyBuf) {
			if (NorravioKeyBuf.Equals(string.Empty)) {
				return false;
			}

			//< sector 1 record length: length of bytes data: marker, length of record (marker), lock code, key data
			if (NorravioKeyBuf.Substring(15, 1) != "1") {
				return false;
			}
			int iSec1RLenLength = Convert.ToInt32(NorravioKeyBuf.Substring(16, 3));
			if (NorravioKeyBuf.Substring(19 + iSec1RLenLength, 1) != "2") {
				return false;
			}

			int iSec2LengthLength = Convert.ToInt32(NorravioKeyBuf.Substring(20 + iSec1RLenLength, 3));
			if (NorravioKeyBuf.Substring(23 + iSec1RLenLength + iSec2LengthLength, 1) != "3") {
				return false;
			}

			int iKeyStringLength = Convert.ToInt32(NorravioKeyBuf.Substring(24 + iSec1RLenLength + iSec2LengthLength, 3));
			
			// Named for sector 1, but after adding both earlier section lengths this is the index
			// of the third section's data, just past its length field.
			int iSec1DataIndex = 27;
			iSec1DataIndex += iSec1RLenLength;
			iSec1DataIndex += iSec2LengthLength;
			if (NorravioKeyBuf.Length < iSec1DataIndex + 34) {
				return false;
			}

			if(iKeyStringLength != 34){
				return false;
			}

			string sKeyStringLockCode = "";
			// Swapping each pair of characters reverses the two nibbles of every hex byte before
			// decoding.
			for(int i=iSec1DataIndex;i<iSec1DataIndex+iKeyStringLength;i+=2){
				sKeyStringLockCode += NorravioKeyBuf.Substring(i+1,1);
				sKeyStringLockCode += NorravioKeyBuf.Substring(i,1);
			}
			int lenBytes;		

			byte[] bytesBuf = HexEncoding.GetBytes(sKeyStringLockCode, out lenBytes);
			byte[] keyData = new Byte[bytesBuf.Length];
			int iIndex=0;
			// Reverses byte order, so the last decoded byte becomes keyData[0].
			for (int k=bytesBuf.Length -1; k >= 0; k--) {
				keyData[iIndex] = bytesBuf[k];
				iIndex++;
			}
			// Goes through the KeyData setter, which accepts only 17 bytes, and 34 hex characters
			// decode to exactly that.
			KeyData = keyData;
			return true;
		
		}

		public byte[] KeyData {
			get { 
				return m_KeyData;
			}

			set {
				// Exactly 17 bytes are accepted, matching what LoadKeyDataFromIRSResponse
				// produces; any other length leaves the old value.
				if ((value != null) && (value.Length == 17)) {
					m_KeyData = new Byte[value.Length];
					value.CopyTo(m_KeyData, 0);
				}
			}
		}

		public byte[] ElevatorMask {
			get { 
				return m_ElevatorMask;
			}

			set {
				// Must be exactly RELAY_MASK_SIZE (42) bytes, which is 336 relay bits.
				if ((value != null) && (value.Length == 42)) {
					m_ElevatorMask = new Byte[value.Length];
					value.CopyTo(m_ElevatorMask, 0);
				}
			}
		}

		/// <summary>
		/// Set this before encoding, because MapToAttributs uses it to decide which attributes are
		/// included.
		/// </summary>
		public eVIPCommand VIPCommand {
			get { 
				return m_eVIPCommand;
			}

			set {
				m_eVIPCommand = value;
			}
		}

		/// <summary>
		/// Always returns 32 slots. The set flags are packed at the front in ascending enum value
		/// order, and the rest stay NoOptions, which can never match because it is zero. For
		/// example, m_VIPOptions 0x0005 gives ProcessImmediately,
		/// AccessKeyProvidedOnCheckINSuccessful, then 30 NoOptions.
		/// </summary>
		public eVIPOptions []GetVIPOptionsList(){
			eVIPOptions []vipOptions = new eVIPOptions[32];
			
			for(int i=0;i<32;i++){
				vipOptions[i] = eVIPOptions.NoOptions;
			}

			eVIPOptions vipOption = eVIPOptions.NoOptions;
			
			System.Array Items = Enum.GetValues(vipOption.GetType());
		
			System.Collections.IEnumerator enMessageItems = Items.GetEnumerator();

			bool more = enMessageItems.MoveNext();
				
			int stackIdx = 0;
			int count = 0;
			while ((Items.Length > stackIdx) && (more != false))
			{
				vipOption = (eVIPOptions)enMessageItems.Current;
				if ((this.m_VIPOptions&(uint)vipOption) != 0){
					vipOptions[stackIdx] = vipOption;
					stackIdx++;
				}
				more = enMessageItems.MoveNext();
				count++;
			}
		
			return vipOptions;
		}

		/// <summary>
		/// NoOptions clears every flag. Any other value is ORed in only if it equals one declared
		/// member, so a combined value such as 0x0003 is ignored and the existing flags stay as
		/// they are.
		/// </summary>
		public void AddVIPOption(eVIPOptions NewVIPOption){
			if(eVIPOptions.NoOptions == NewVIPOption){
				m_VIPOptions = (uint)eVIPOptions.NoOptions;
				return;
			}

			eVIPOptions vipOption = eVIPOptions.NoOptions;
			
			System.Array Items = Enum.GetValues(vipOption.GetType());
		
			System.Collections.IEnumerator enMessageItems = Items.GetEnumerator();

			bool more = enMessageItems.MoveNext();
				
			int stackIdx = 0;
			int count = 0;
			while ((Items.Length > stackIdx) && (more != false)) {
				vipOption = (eVIPOptions)enMessageItems.Current;
				if (vipOption == NewVIPOption){
					m_VIPOptions |= (uint)NewVIPOption;
					return;
				}
				more = enMessageItems.MoveNext();
				count++;
			}
		}

		public DateTime ExpireAt {
			get { 
				// If the conversion fails, the error is logged and DateTime.MinValue is returned,
				// so callers should treat MinValue as "unknown".
				try {
					return ConvertToDateTime(m_ExpireAt);
				}
				catch (Exception exException) {
					m_EventLog.LogError(exException);
				}
				return DateTime.MinValue;
			}

			set {
				m_ExpireAt = ConvertDateTimeToZCL(value);
			}
		}

		public UInt32 ExpireAtSeconds {
			get { 
				return m_ExpireAt;
			}

		}

		/// <summary>
		/// Encoded as a ZCL_DATA32 attribute only when VIPCommand is VIPCmdSetFloorLockDown.
		/// </summary>
		public UInt32 SetFloorLockDown {
			get { 
				return m_SetFloorLockDown;
			}

			set {
				m_SetFloorLockDown = value;
			}
		}

		/// <summary>
		/// Encoded as a ZCL_DATA32 attribute only when VIPCommand is VIPCmdGetFloorLockDownStatus.
		/// </summary>
		public UInt32 GetFloorLockDownStatus {
			get { 
				return m_GetFloorLockDownStatus;
			}

			set {
				m_GetFloorLockDownStatus = value;
			}
		}

		public byte[] FloorLockDownMask {
			get { 
				return m_FloorLockDownMask;
			}

			set {
				// Exactly 42 bytes are accepted; it is sent only with VIPCmdSetFloorLockDown.
				if ((value != null) && (value.Length == 42)) {
					m_FloorLockDownMask = new Byte[value.Length];
					value.CopyTo(m_FloorLockDownMask, 0);
				}
			}
		}

		/// <summary>
		/// Each key byte becomes one character for crypto.GetCard. Option characters 0 to 3 set the
		/// high nibble of track byte 5, and characters 4 to 11 set all of byte 4, where "1" means
		/// the bit is set. keyOptions therefore needs at least 12 characters; a shorter string
		/// throws inside the try and returns false. keyData is replaced only when every step
		/// succeeds.
		/// </summary>
		public bool SetPassBitsOnStandardLevelKey (ref byte[] keyData, string keyOptions){
			bool bRet = true;
			NorravioCryptoServices crypto = null;
			try {
				crypto = new NorravioCryptoServices();
				byte[] buffer = keyData;
				String a = buffer[0].ToString();
				int p = Convert.ToInt32(buffer[0]);
				String sBuffer = string.Empty;
				foreach(byte b in buffer)
				{
					sBuffer += Convert.ToChar(b);
				}

				byte[] dTrackByte = crypto.GetCard(sBuffer) ;
				// Keeps the low nibble of byte 5 and clears the four pass bits, so the options
				// fully replace earlier settings.
				dTrackByte[5] &= 0x0f;				
				if (keyOptions.Substring(0,1) == "1")
				{
					dTrackByte[5] |= PASS_BIT_0;
				}
				if (keyOptions.Substring(1,1) == "1")
				{
					dTrackByte[5] |= PASS_BIT_1;
				}
				if (keyOptions.Substring(2,1) == "1")
				{
					dTrackByte[5] |= PASS_BIT_2;
				}
				if (keyOptions.Substring(3,1) == "1")
				{
					dTrackByte[5] |= PASS_BIT_3;
				}

				// Byte 4 holds only pass bits 4 to 11, so it is cleared completely before they are
				// applied.
				dTrackByte[4] &= 0x00;
				if (keyOptions.Substring(4,1) == "1")
				{
					dTrackByte[4] |= PASS_BIT_4;
				}
				if (keyOptions.Substring(5,1) == "1")
				{
					dTrackByte[4] |= PASS_BIT_5;
				}
				if (keyOptions.Substring(6,1) == "1")
				{
					dTrackByte[4] |= PASS_BIT_6;
				}
				if (keyOptions.Substring(7,1) == "1")
				{
					dTrackByte[4] |= PASS_BIT_7;
				}
				if (keyOptions.Substring(8,1) == "1")
				{
					dTrackByte[4] |= PASS_BIT_8;
				}
				if (keyOptions.Substring(9,1) == "1")
				{
					dTrackByte[4] |= PASS_BIT_9;
				}
				if (keyOptions.Substring(10,1) == "1")
				{
					dTrackByte[4] |= PASS_BIT_10;
				}
				if (keyOptions.Substring(11,1) == "1")
				{
					dTrackByte[4] |= PASS_BIT_11;
				}

				//< commomn fixup of LRC						
				int nTemp;
				nTemp = 0;
				// Sums every byte except the last, which will hold the checksum.
				for(int i=0;i<(dTrackByte.Length -1);i++)
					nTemp += dTrackByte[i];
			
				// The checksum is 0xff minus the sum, keeping the low 8 bits; for a sum of 0x134,
				// 255 - 308 = -53, and -53 & 0xff = 0xCB.
				nTemp = 0xff - nTemp;
				dTrackByte[dTrackByte.Length - 1] = Convert.ToByte( nTemp & 0xff);
				
				keyData = crypto.SetCard(dTrackByte);
			}
			catch {
				bRet = false;
			}
			return bRet;
		}

		/// <summary>
		/// For each row, RelayGroupID and RelayID (1-based) set one bit at (group - 1) * 8 + relay
		/// - 1; group 2, relay 3 sets bit 10. A missing or unconvertible value becomes -1, and any
		/// value above the maximum stops the loop and returns false, leaving bits from earlier rows
		/// set. Existing bits are never cleared. relayMask must hold at least 336 bits.
		/// </summary>
		public static bool SetElevatorRelaysMask(System.Data.DataTable dt, ref System.Collections.BitArray relayMask) {
			bool bRet = true;
			try {
				for (int i=0; i< dt.Rows.Count; i++) {
					int iRelayGroupID = -1;
					try {
						iRelayGroupID = Convert.ToInt32(dt.Rows[i]["RelayGroupID"]);
					}
					catch{
						iRelayGroupID =-1;
					}
					if(iRelayGroupID == -1 || iRelayGroupID > XDHSP_MessengerVIPCommand.MaxRelaysGroups){
						bRet = false;
					}
					
					int iRelayID = -1;
					try {
						iRelayID = Convert.ToInt32(dt.Rows[i]["RelayID"]);
					}
					catch {
						iRelayID = -1;
					}
					if(iRelayID == -1 || iRelayID > XDHSP_MessengerVIPCommand.MaxRelays){
						bRet = false;
					}
					if(bRet == false){
						break;
					}
					else{
						// A group or relay of 0 passes the checks above but gives a negative
						// index, which BitArray rejects with an exception that the outer catch
						// turns into false.
						relayMask[((iRelayGroupID-1)*8)+iRelayID-1] = true;
					}
				}
			}
			catch {
				bRet = false;
			}
			return bRet;
		}

		/// <summary>
		/// For set and get commands, each KeyLevelId N of 1 or more sets bit N-1 and is appended to
		/// sKeys. For example, levels 1 and 3 give mask 0x00000005 and "1,3". A level below 1 marks
		/// failure but the loop continues. BackToNormalState sets all 32 bits (0xFFFFFFFF), and
		/// other command types leave the mask 0. On failure levelsMask stays 0, while sKeys may
		/// still be filled.
		/// </summary>
		public static bool SetKeyLevelLockdownMask(System.Data.DataTable dt, eFloorLockdownCommandType cmdType, ref UInt32 levelsMask, ref string sKeys) {
			bool bRet = true;
			int iKeyLevelId = 0;
			levelsMask = 0;
			sKeys = string.Empty;
			
			try {
				System.Collections.BitArray levelsBits = new System.Collections.BitArray(32);
				
				if(cmdType == eFloorLockdownCommandType.SetFloorLockDown || cmdType == eFloorLockdownCommandType.GetFlorLockdownStatus){
					for (int i=0; i< dt.Rows.Count; i++) {
						try {
							iKeyLevelId = Convert.ToInt32(dt.Rows[i]["KeyLevelId"]);
						}
						catch{
							iKeyLevelId =0;
						}
						
						if (iKeyLevelId >= 1) {
							levelsBits[iKeyLevelId-1] = true;	
							sKeys = sKeys + dt.Rows[i]["KeyLevelId"].ToString() + ",";			
						}
						else {
							bRet = false;
						}
					}
					// With no valid rows sKeys is empty, so Substring(0, -1) throws and the outer
					// catch returns false; a level above 32 fails the same way at the BitArray
					// index.
					sKeys = sKeys.Substring(0,sKeys.Length-1); //strip completion ,
				}
				else if(cmdType == eFloorLockdownCommandType.BackToNormalState ) {
					levelsBits.SetAll(true);
				}
				
				if(bRet == true ){
					try {
						byte[] b = new byte[4];
						// BitArray.CopyTo packs bit 0 into the low bit of b[0], and the shifts
						// below rebuild the bytes little-endian, so level N lands in bit N-1 of
						// levelsMask.
						levelsBits.CopyTo(b, 0);

						levelsMask = ((UInt32)b[3])<<24;
						levelsMask |= ((UInt32)b[2])<<16;
						levelsMask |= ((UInt32)b[1])<<8;
						levelsMask |= b[0];
					}
					catch {
						bRet = false;
					}
				}
			}
			catch {
				bRet = false;
			}
			return bRet;
		}

		/// <summary>
		/// Uses the opposite polarity to SetElevatorRelaysMask: every bit is set first and each
		/// listed relay is cleared, using the same index formula. BackToNormalState returns right
		/// away with all bits set and ignores dt. On a bad row the loop stops, and the bits already
		/// cleared stay cleared.
		/// </summary>
		public static bool SetFloorLockdownMask(System.Data.DataTable dt, eFloorLockdownCommandType cmdType, ref System.Collections.BitArray relayMask) {
			bool bRet = true;
			
			relayMask.SetAll(true);
			if(cmdType == eFloorLockdownCommandType.BackToNormalState){
				return bRet;
			}
			
			try {
				for (int i=0; i< dt.Rows.Count; i++) {
					int iRelayGroupID = -1;
					try {
						iRelayGroupID = Convert.ToInt32(dt.Rows[i]["RelayGroupID"]);
					}
					catch{
						iRelayGroupID =-1;
					}
					if(iRelayGroupID == -1 || iRelayGroupID > XDHSP_MessengerVIPCommand.MaxRelaysGroups){
						bRet = false;
					}
					
					int iRelayID = -1;
					try {
						iRelayID = Convert.ToInt32(dt.Rows[i]["RelayID"]);
						
					}
					catch{
						iRelayID =-1;
					}
					if(iRelayID == -1 || iRelayID > XDHSP_MessengerVIPCommand.MaxRelays){
						bRet = false;
					}
					if(bRet ==false){
						break;
					}
					else {
						relayMask[((iRelayGroupID-1)*8)+iRelayID-1] = false;
					}
				}
			}
			catch {
				bRet = false;
			}
			return bRet;		
		}
		
		public UInt16 ExtendedKeyUpdate {
			get { 
				return m_ExtendedKeyUpdate;
			}

			// Encoded as INT16U only under VIPCmdExtendedKeyUpdate.
			set {
				m_ExtendedKeyUpdate = value;
			}
		}

		public byte[] KeyDataElevatorMask {
			get { 
				return m_KeyDataElevatorMask;
			}

			set {
				// The accepted length, 59, equals the 17-byte KeyData length plus the 42-byte
				// ElevatorMask length; any other length is ignored.
				if ((value != null) && (value.Length == 59)) {
					m_KeyDataElevatorMask = new Byte[value.Length];
					value.CopyTo(m_KeyDataElevatorMask, 0);
				}
			}
		}

		/// <summary>
		/// Only the first 17 bytes of keyData are passed to GetCard. Pass bits 0, 2 and 3 are ORed
		/// into track byte 5 without clearing the other bits. The checksum over bytes 0 to 15 goes
		/// into byte 16, and the first 17 bytes returned by SetCard overwrite keyData in place,
		/// leaving any later bytes unchanged. If keyData is shorter than 17 bytes, Array.Copy
		/// throws and false is returned.
		/// </summary>
		public bool SetExtendedKeyUpdate (ref byte[] keyData){
			bool bRet = true;
			NorravioCryptoServices crypto = null;
			int iSector1DataLen = 17;
			try {
				crypto = new NorravioCryptoServices();

				string sKeyData = string.Empty;
				int i =0;
				foreach(byte b in keyData)
				{
					if(i<iSector1DataLen) {
						sKeyData += Convert.ToChar(b);
					}
					i++;
				}

				byte[] dTrackByte = crypto.GetCard(sKeyData) ;
				dTrackByte[5] |= PASS_BIT_0;
				dTrackByte[5] |= PASS_BIT_2;
				dTrackByte[5] |= PASS_BIT_3;
				//< commomn fixup of LRC						
				int nTemp;
				nTemp = 0;
				for(int k=0;k<(iSector1DataLen-1);k++)
					nTemp += dTrackByte[k];
			
				nTemp = 0xff - nTemp;
				// Uses the same 0xff-minus-sum rule as SetPassBitsOnStandardLevelKey, but over a
				// fixed 17 bytes rather than the whole track array.
				dTrackByte[iSector1DataLen - 1] = Convert.ToByte( nTemp & 0xff);
				
				Array.Copy(crypto.SetCard(dTrackByte), keyData, iSector1DataLen);
			}
			catch {
				bRet = false;
			}
			return bRet;
		}

		/// <summary> 
		/// Calculate the number of generic field in current message class.
		/// </summary>
		protected override int GetMessageItemCT(){
			return 1;
		}

		/// <summary>
		/// Mapping the Zigbee attribute into generic field in current message class.
		/// </summary>
		protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex) {
			bool bRet = true;
			
			try {
				Object objValue = null;

				//< command response and manufactory specific
				if((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID) 
				{
					byte[] kk=(byte[]) oData;
					//< pass in an object in order to ensure the object type unboxed is compatible with the background object type
					objValue = TransactionID;

					DeSerialize (ref kk, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref objValue);
					TransactionID = Convert.ToUInt32(objValue);

					bRet = true; 
				}
				
				eZigbeeVIPCommandAttributes eZBCommand = (eZigbeeVIPCommandAttributes)ID;
				switch(eZBCommand) {

					case eZigbeeVIPCommandAttributes.DeleteVIP_ID:
							byte [] bTemp= (byte[]) oData;
                            m_VIP_ID = new Byte[bTemp.Length];
							bTemp.CopyTo(m_VIP_ID, 0);
                            VIPCommand = eVIPCommand.VIPCmdDelete;
                            bRet = true;

						break;

					case eZigbeeVIPCommandAttributes.AddVIP_ID:
							byte [] bTemp1= (byte[]) oData;
                            m_VIP_ID = new Byte[bTemp1.Length];
							bTemp1.CopyTo(m_VIP_ID, 0);
                            VIPCommand = eVIPCommand.VIPCmdAdd;
                            bRet = true;
						break;

					case eZigbeeVIPCommandAttributes.ClearVIPList:
							VIPCommand = eVIPCommand.VIPCmdClearList;
							bRet = true;
						break;

					case eZigbeeVIPCommandAttributes.KeyString:
						byte [] bTemp2= (byte[]) oData;
						m_KeyData = new Byte[bTemp2.Length];
						bTemp2.CopyTo(m_KeyData, 0);
						bRet = true;
						break;

					case eZigbeeVIPCommandAttributes.SetElevatorMask:
						byte [] bTemp3= (byte[]) oData;
						m_ElevatorMask = new Byte[bTemp3.Length];
						bTemp3.CopyTo(m_ElevatorMask, 0);
						bRet = true;
						break;

					// The raw value is turned into a DateTime and then stored through the ExpireAt
					// setter, which converts it back with ConvertDateTimeToZCL.
					case eZigbeeVIPCommandAttributes.ExpireAt:
						UInt32 v;
						byte [] bExpireAt= (byte[]) oData;
						v = 0;
						
						 objValue = v;

						DeSerialize (ref bExpireAt, Marshal.SizeOf(v), v.GetType(), ref objValue);
						v = Convert.ToUInt32(objValue);

						ExpireAt = ConvertToDateTime(v);
						
						bRet = true;
						break;

					case eZigbeeVIPCommandAttributes.UpdateVIP_ID:
						byte [] bTemp4= (byte[]) oData;
						m_VIP_ID = new Byte[bTemp4.Length];
						bTemp4.CopyTo(m_VIP_ID, 0);
						VIPCommand = eVIPCommand.VIPCmdUpdate;
						bRet = true;
						break;

					case eZigbeeVIPCommandAttributes.VIPOptions:
						UInt32 vo;
						byte []bVIPOptions = (byte[]) oData;
						// Seeding with the current field gives DeSerialize a boxed UInt32 of the
						// right type; the decoded value then replaces every existing option flag.
						vo = m_VIPOptions;
						
						objValue = vo;

						DeSerialize (ref bVIPOptions, Marshal.SizeOf(vo), vo.GetType(), ref objValue);
						vo = Convert.ToUInt32(objValue);

						m_VIPOptions = vo;
						
						bRet = true;
						break;
				
					case eZigbeeVIPCommandAttributes.SetFloorLockdown:
						UInt32 vf;
						byte []bSetFloorLockdown = (byte[]) oData;
						vf = m_SetFloorLockDown;
						
						objValue = vf;

						DeSerialize (ref bSetFloorLockdown, Marshal.SizeOf(vf), vf.GetType(), ref objValue);
						vf = Convert.ToUInt32(objValue);
						
						m_SetFloorLockDown= vf;
						VIPCommand = eVIPCommand.VIPCmdSetFloorLockDown;
						bRet = true;
						break;

					case eZigbeeVIPCommandAttributes.GetFloorLockdownStatus:
						UInt32 vg;
						byte []bGetFloorLockdownStatus = (byte[]) oData;
						vg = m_GetFloorLockDownStatus;
						
						objValue = vg;

						DeSerialize (ref bGetFloorLockdownStatus, Marshal.SizeOf(vg), vg.GetType(), ref objValue);
						vg = Convert.ToUInt32(objValue);

						
						m_GetFloorLockDownStatus= vg;
						VIPCommand = eVIPCommand.VIPCmdGetFloorLockDownStatus;
						bRet = true;
						break;

						
					case eZigbeeVIPCommandAttributes.FloorLockdownMask:
						byte [] bTemp5= (byte[]) oData;
						m_FloorLockDownMask = new Byte[bTemp5.Length];
						bTemp5.CopyTo(m_FloorLockDownMask, 0);
						bRet = true;
						break;

					case eZigbeeVIPCommandAttributes.ExtendedKeyUpdate:
					
                        byte []bavalue= (byte[]) oData;
                        // This attribute is 16 bits wide, so a UInt16 sets the size and type for
                        // DeSerialize.
                        UInt16 bav = 0;
                        Object objVal = bav;
						
						DeSerialize (ref bavalue, Marshal.SizeOf(bav), bav.GetType(), ref objVal);

                        bav = Convert.ToUInt16(objVal);
					
                        
						m_ExtendedKeyUpdate = bav;
						VIPCommand = eVIPCommand.VIPCmdExtendedKeyUpdate;
						bRet = true;
						break;
						
					// Receiving either extended-update attribute marks the message as
					// VIPCmdExtendedKeyUpdate.
					case eZigbeeVIPCommandAttributes.KeyDataElevatorMask:
						byte [] bTemp6 = (byte[]) oData;
						m_KeyDataElevatorMask = new Byte[bTemp6.Length];
						bTemp6.CopyTo(m_KeyDataElevatorMask, 0);
						VIPCommand = eVIPCommand.VIPCmdExtendedKeyUpdate;
						bRet = true;
						break;
				}
			}
			catch(Exception exection) {
				bRet = false;
				m_EventLog.LogError("XDHSP_MessengerVIPCommand:MapFromAttributs failed: ", exection);
			}
			return bRet;
		}
	
		/// <summary>
		/// Mapping the generic field from current message class into Zigbee attribute,
		/// will be called in Encode() method, which runs before the message grap.
		/// </summary>
		protected override bool MapToAttributs(UInt16 ID, ref Object oData, ref eAttributeTypes AType, UInt16 iIndex) {
			bool bRet = true;
			
			try {
				eZigbeeVIPCommandAttributes eZBCommand = (eZigbeeVIPCommandAttributes)ID;
				switch(eZBCommand) {
					case eZigbeeVIPCommandAttributes.DeleteVIP_ID:
					   if ( (m_eVIPCommand == eVIPCommand.VIPCmdDelete) && (m_VIP_ID != null) ) {
                            oData = m_VIP_ID;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        else {
                            bRet = false;
                        }
						
						break;

					case eZigbeeVIPCommandAttributes.AddVIP_ID:
						if ( (m_eVIPCommand == eVIPCommand.VIPCmdAdd) && (m_VIP_ID != null) ) {
                            oData = m_VIP_ID;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        else {
                            bRet = false;
                        }
						
						break;

					case eZigbeeVIPCommandAttributes.KeyString:
						if((m_KeyData != null) && (m_eVIPCommand != eVIPCommand.VIPCmdExtendedKeyUpdate)) {
							oData = m_KeyData;
							AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						break;

					case eZigbeeVIPCommandAttributes.SetElevatorMask:
						if ((m_ElevatorMask != null) && (m_eVIPCommand == eVIPCommand.VIPCmdUpdate)) {
							oData = m_ElevatorMask;
							AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						break;

					case eZigbeeVIPCommandAttributes.ExpireAt:
						if((m_eVIPCommand != eVIPCommand.VIPCmdUpdate) && (m_eVIPCommand != eVIPCommand.VIPCmdExtendedKeyUpdate)) {
							oData = m_ExpireAt;
							AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						break;

					case eZigbeeVIPCommandAttributes.UpdateVIP_ID:
						if ( (m_eVIPCommand == eVIPCommand.VIPCmdUpdate) && (m_VIP_ID != null) ) {
							oData = m_VIP_ID;
							AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						break;

					case eZigbeeVIPCommandAttributes.VIPOptions:
						if((m_eVIPCommand != eVIPCommand.VIPCmdUpdate) && (m_eVIPCommand != eVIPCommand.VIPCmdExtendedKeyUpdate)) {
							oData = m_VIPOptions;
							AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						break;

					case eZigbeeVIPCommandAttributes.ClearVIPList:
						if(m_eVIPCommand == eVIPCommand.VIPCmdClearList) {
							// Carries no payload, so oData is left as it came in and only the type
							// marks the attribute.
							AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						break;

					case eZigbeeVIPCommandAttributes.SetFloorLockdown:
						if(m_eVIPCommand == eVIPCommand.VIPCmdSetFloorLockDown) {
							oData = m_SetFloorLockDown;
							AType = eAttributeTypes.ZCL_DATA32_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						break;

					
					case eZigbeeVIPCommandAttributes.GetFloorLockdownStatus:
						if(m_eVIPCommand == eVIPCommand.VIPCmdGetFloorLockDownStatus) {
							oData = m_GetFloorLockDownStatus;
							AType = eAttributeTypes.ZCL_DATA32_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						
						break;

					case eZigbeeVIPCommandAttributes.FloorLockdownMask:
                        if ( (m_eVIPCommand == eVIPCommand.VIPCmdSetFloorLockDown) && (m_FloorLockDownMask != null) ) {
                            oData = m_FloorLockDownMask;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        else {
                            bRet = false;
                        }
						
						break;

					case eZigbeeVIPCommandAttributes.ExtendedKeyUpdate:
						if ( m_eVIPCommand == eVIPCommand.VIPCmdExtendedKeyUpdate) {
							oData = m_ExtendedKeyUpdate;
							AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
									
						break;
						
					case eZigbeeVIPCommandAttributes.KeyDataElevatorMask:
                        if ( (m_KeyDataElevatorMask != null) && (m_eVIPCommand == eVIPCommand.VIPCmdExtendedKeyUpdate) ) {
							oData = m_KeyDataElevatorMask;
							AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
						}
						else {
							bRet = false;
						}
						break;
					// IDs outside this enum are never encoded by this class.
					default:
						bRet = false;
						break;
				}
			}
			catch(Exception exection) {
				bRet = false;
				m_EventLog.LogError("eZigbeeVIPCommandAttributes:MapToAttributs failed: ", exection);
			}
			return bRet;
		}

		#region vip key attribute bits
		/*
		* Miscellaneous Permissions Byte
		* Pass bits in sector 1
		*/

		private const byte  PASS_BIT_0   					=   0x10;
		private const byte  PASS_BIT_1   					=	0x20;
		private const byte  PASS_BIT_2   					=   0x40;
		private const byte  PASS_BIT_3   					=	0x80;

		/// <summary>
		/// PASS_BIT_4 to PASS_BIT_11 cover all eight bits of track byte 4, while PASS_BIT_0 to
		/// PASS_BIT_3 use only the high nibble of byte 5, so both pass-bit methods leave the low
		/// nibble of byte 5 alone.
		/// </summary>
		private const byte  PASS_BIT_4     				 	=	0x01;
		private const byte  PASS_BIT_5   					=	0x02;
		private const byte  PASS_BIT_6   					=	0x04;
		private const byte  PASS_BIT_7   					=	0x08;
		private const byte  PASS_BIT_8   					=	0x10;
		private const byte  PASS_BIT_9   					=	0x20;
		private const byte  PASS_BIT_10  					=	0x40;  
		private const byte  PASS_BIT_11  					=	0x80;
		#endregion

	}
}
