/*
 * Exposes one DHSP message's fields as properties and converts the message between its structured
 * form, binary buffers and XML. Header fields live in either a bulk or a regular variant of
 * DHSPMsg, and most accessors pick the variant from the current message type through IsBulkMsg, so
 * the message type must be set before the other header fields. VIP command and event data sit in a
 * separate wrapper, M_XDHSP_Obj, whose getters fall back to defaults when it is missing or holds
 * the other class. Serialization turns DHSPMsg into Payload and, for extended messages, puts a
 * marshaled header in front of it to form EXTPayload; deserialization runs the reverse path from
 * those buffers. The XML properties present Payload as hex text or as a base64 parameter inside a
 * SOAP SendToDevice request.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;
using System.Linq;
using System.Data;
using Symelor.Wireless.BLayer.WirelessTools.Control4.Director;

namespace Symelor.Wireless.BLayer.WirelessTools
{
	public partial class CM_DHSP : CBaseWorkingClass,System.ICloneable,IDHSP
	{
		/// <remarks>Messenger VIP Command and Events handling</remarks>
		/// <value>VIP_ID</value>
		public byte[] VIPID
		{
			// Returns the VIP id from whichever VIP wrapper class is loaded; null when there is no
			// wrapper or it holds neither a VIP command nor a VIP event.
			get
			{
				if(M_XDHSP_Obj != null)
				{
					switch (M_XDHSP_Obj.GetMessageClass())
					{
						case eMessageClass.VIPMessageCommand:
							return ((XDHSP_MessengerVIPCommand)(M_XDHSP_Obj.GetMessage())).VIP_ID;
						case eMessageClass.VIPMessageEvent:
							return ((XDHSP_MessengerVIPEvent)(M_XDHSP_Obj.GetMessage())).VIP_ID;
					}
				}
				return null;
			}
			set
			{
				// Unlike the other VIP setters, this one never creates the wrapper; with no
				// wrapper, or a non-VIP class, the value is dropped.
				if(M_XDHSP_Obj == null)
				{
					return;
				}

				switch (M_XDHSP_Obj.GetMessageClass())
				{
					case eMessageClass.VIPMessageCommand:
						((XDHSP_MessengerVIPCommand)(M_XDHSP_Obj.GetMessage())).VIP_ID = value;
						break;
					case eMessageClass.VIPMessageEvent:
						((XDHSP_MessengerVIPEvent)(M_XDHSP_Obj.GetMessage())).VIP_ID = value;
						break;
				}
			}
		}

		public XDHSP_MessengerVIPCommand.eVIPCommand VIPCommand
		{
			get
			{
				if(M_XDHSP_Obj != null)
				{
					if (M_XDHSP_Obj.GetMessageClass() != eMessageClass.VIPMessageCommand)
						return XDHSP_MessengerVIPCommand.eVIPCommand.VIPCmdNone;
					return ((XDHSP_MessengerVIPCommand)(M_XDHSP_Obj.GetMessage())).VIPCommand;
				}
				return XDHSP_MessengerVIPCommand.eVIPCommand.VIPCmdNone;
			}
			// Creates a command wrapper on first use; if a wrapper of another class already
			// exists, the value is ignored rather than replacing that wrapper.
			set
			{
				if(M_XDHSP_Obj == null)
				{
					M_XDHSP_Obj = new M_XDHSP(eMessageClass.VIPMessageCommand);
				}
				else
				{
					if (M_XDHSP_Obj.GetMessageClass() != eMessageClass.VIPMessageCommand)
						return;
				}
				((XDHSP_MessengerVIPCommand)(M_XDHSP_Obj.GetMessage())).VIPCommand = value;
			}
		}

		public XDHSP_MessengerVIPEvent.eVIPEvents[] eaVIPEvents
		{
			get
			{
				if(M_XDHSP_Obj != null)
				{
					if (M_XDHSP_Obj.GetMessageClass() != eMessageClass.VIPMessageEvent)
						return null;
					return ((XDHSP_MessengerVIPEvent)(M_XDHSP_Obj.GetMessage())).GetVIPEventList();
				}
				return null;
			}
			set
			{
				if(M_XDHSP_Obj == null)
				{
					M_XDHSP_Obj = new M_XDHSP(eMessageClass.VIPMessageEvent);
				}
				else
				{
					if (M_XDHSP_Obj.GetMessageClass() != eMessageClass.VIPMessageEvent)
						return;
				}
				XDHSP_MessengerVIPEvent objXDHSP = (XDHSP_MessengerVIPEvent)(M_XDHSP_Obj.GetMessage());
				// Events are appended to any already in the wrapper, not put in their place; a
				// null array makes the foreach throw NullReferenceException.
				foreach(XDHSP_MessengerVIPEvent.eVIPEvents VIPEvent in value)
				{
					objXDHSP.AddVIPEvent(VIPEvent);
				}
			}
		}

		public bool bVIPTransactionSuccessful
		{
			get
			{
				// A missing wrapper or a non-event message counts as successful, so false is only
				// seen for an event that reports a failed transaction.
				if(M_XDHSP_Obj != null)
				{
					if (M_XDHSP_Obj.GetMessageClass() != eMessageClass.VIPMessageEvent)
						return true;
					return ((XDHSP_MessengerVIPEvent)(M_XDHSP_Obj.GetMessage())).IsTransactionSuccessfull();
				}
				return true;
			}
			set
			{
				if(M_XDHSP_Obj == null)
				{
					M_XDHSP_Obj = new M_XDHSP(eMessageClass.VIPMessageEvent);
				}
				else
				{
					if (M_XDHSP_Obj.GetMessageClass() != eMessageClass.VIPMessageEvent)
						return;
				}
				((XDHSP_MessengerVIPEvent)(M_XDHSP_Obj.GetMessage())).SetVIPTransactionStatus(value);
			}
		}

		public XDHSP_MessengerVIPEvent.eVIPKeyErrors VIPKeyError
		{
			get
			{
				// As with the other event getters, VIPNoErrors is the fallback when no event
				// wrapper is loaded.
				if(M_XDHSP_Obj != null)
				{
					if (M_XDHSP_Obj.GetMessageClass() != eMessageClass.VIPMessageEvent)
						return XDHSP_MessengerVIPEvent.eVIPKeyErrors.VIPNoErrors;
					return ((XDHSP_MessengerVIPEvent)(M_XDHSP_Obj.GetMessage())).GetVIPKeyError();
				}
				return XDHSP_MessengerVIPEvent.eVIPKeyErrors.VIPNoErrors;
			}
			set
			{
				if(M_XDHSP_Obj == null)
				{
					M_XDHSP_Obj = new M_XDHSP(eMessageClass.VIPMessageEvent);
				}
				else
				{
					if (M_XDHSP_Obj.GetMessageClass() != eMessageClass.VIPMessageEvent)
						return;
				}
				((XDHSP_MessengerVIPEvent)(M_XDHSP_Obj.GetMessage())).SetVIPKeyError(value);
			}
		}

		public string RetrieveVIPEventFromMessage(CM_DHSP obj)
		{
			String strMessage = string.Empty;
			int countInt = 0;

			try
			{
				// Each recognized event overwrites strMessage, so the result is the text of the
				// last recognized event: for events {VIPAccessGranted, VIPFirstAccess} it returns
				// "VIP First access". Unknown values keep the previous text, and a null event list
				// throws inside the try and yields the empty string.
				foreach( XDHSP_MessengerVIPEvent.eVIPEvents evtValue in obj.eaVIPEvents )
				{
					switch( evtValue )
					{
						case XDHSP_MessengerVIPEvent.eVIPEvents.VIPAccessFromKeyCard:
							strMessage = "VIP Access From Keycard";
							break;
						case XDHSP_MessengerVIPEvent.eVIPEvents.VIPAccessGranted:
							strMessage = "VIP Access granted";
							break;
						case XDHSP_MessengerVIPEvent.eVIPEvents.VIPAccessDenied:
							strMessage = "VIP Access denied";
							break;
						case XDHSP_MessengerVIPEvent.eVIPEvents.VIPFirstAccess:
							strMessage = "VIP First access";
							break;
						case XDHSP_MessengerVIPEvent.eVIPEvents.VIPNotInList:
							strMessage = "VIP Not in lock";
							break;
						case XDHSP_MessengerVIPEvent.eVIPEvents.VIPListCommandCompleted:
							strMessage = "VIP Command completed";
							break;
						case XDHSP_MessengerVIPEvent.eVIPEvents.VIPListCommandNOTCompleted:
							strMessage = "VIP Command not completed";
							break;
						case XDHSP_MessengerVIPEvent.eVIPEvents.ExtendedEvents:
							strMessage = "Extended Events";
							break;
						default:
							break;
					}
					countInt++;
				}
			}
			catch(Exception e)
			{
				LogExceptionMsg(e);
			}
			return strMessage;
		}

		public ushort HubIdentification()
		{
			// HubID reads the bulk or regular header according to the current message type.
			return HubID;
		}

		public string KeyName
		{
			get { return sKeyName; }
			set { sKeyName = value; }
		}

		public string KeyOwnerName
		{
			get { return sOwnerName; }
			set { sOwnerName = value; }
		}

		//Api Function to convert Hub stats into DHSP format
		public eCM_DHSP_ErrorCodes LoadHubStats(HubStatsInfo MyHUBStatsInfo)
		{
			try
			{
				// The message type is set first because the HubID setter below picks the bulk or
				// regular header from it.
				eMessageType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_GET_HUB_INFO;

				HubStatsStatus MessengerHUBStats = new HubStatsStatus();

				// Convert.ToUInt16 throws OverflowException for values outside 0..65535, and the
				// catch turns that into INVALID_MESSAGE_MARSHALING.
				MessengerHUBStats.numDevices = Convert.ToUInt16(MyHUBStatsInfo.EffectiveCT);
				MessengerHUBStats.numOfDaysUp = Convert.ToUInt16(MyHUBStatsInfo.NoOfDaysUp);
				MessengerHUBStats.numOfHoursUp = MyHUBStatsInfo.HoursUp;
				MessengerHUBStats.numOfMinUp = MyHUBStatsInfo.MinutesUp;
				MessengerHUBStats.numOfSecsUp = MyHUBStatsInfo.SecondsUp;

				// The array always has 32 slots: an EffectiveCT above 32 throws
				// IndexOutOfRangeException and also ends in INVALID_MESSAGE_MARSHALING, while
				// slots past the count stay null.
				MessengerHUBStats.lockStatsData = new LockStats[32];

				for(int i=0; i<MyHUBStatsInfo.EffectiveCT; i++)
				{
					MessengerHUBStats.lockStatsData[i]= new LockStats();

					MessengerHUBStats.lockStatsData[i].deviceID = Convert.ToUInt16(MyHUBStatsInfo.Device[i].DeviceID);
					MessengerHUBStats.lockStatsData[i].LockValue = Convert.ToInt16(MyHUBStatsInfo.Device[i].LockValue);
					MessengerHUBStats.lockStatsData[i].OfflineCT = Convert.ToUInt16(MyHUBStatsInfo.Device[i].OfflineCT);
					MessengerHUBStats.lockStatsData[i].PollMissCT = Convert.ToUInt16(MyHUBStatsInfo.Device[i].PollMissedCT);				
					MessengerHUBStats.lockStatsData[i].RegDateTime = MyHUBStatsInfo.Device[i].RegDateTime;
					MessengerHUBStats.lockStatsData[i].RSSIHubValue = Convert.ToInt16(MyHUBStatsInfo.Device[i].RSSIHubValue);
				}//for

				HubID = Convert.ToUInt16(MyHUBStatsInfo.HubID);

				SetHubStatsStatus(ref MessengerHUBStats);

			}
			catch  
			{
				return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
			}

			return eCM_DHSP_ErrorCodes.DHSP_VALID;
		}

		/// <summary>Used to get MAC address from External ID</summary>
		public static byte[] C4SpoofMACAddress(int iHubID, uint ExtID)
		{
			// Both ids go through Convert.ToUInt16, so an id above 65535 or a negative hub id
			// throws OverflowException; Hex then turns each id into two bytes.
			Hex HexExternalID = new Hex(Convert.ToUInt16(ExtID),2);
			Hex HexHubID = new Hex(Convert.ToUInt16(iHubID),2);
				
			byte [] arrExtIDHex = HexExternalID.ToBytes();
			byte [] arrHubIDHex = HexHubID.ToBytes();

			// Six bytes in this order: two fixed 0x0F bytes, the hub id's two bytes, then the
			// external id's two bytes.
			return new byte[]{0xF, 0xF, arrHubIDHex[0],arrHubIDHex[1], arrExtIDHex[0],arrExtIDHex[1]};
		}

		public byte[] XmlC4Payload 
		{
			get{
				// Reads BinPayload as it stands without serializing it, so Serialize must have run
				// before this getter is used.
				string payload = string.Empty;

				// The target device id comes from ExternalDeviceID, whose source field depends on
				// the message type.
				var deviceId = (int)this.ExternalDeviceID;
				var commandName = "Messenger";

				ParameterCollection C4DeviceCommandParams = new ParameterCollection();

				// Create base64 encoded messenger request
				var base64MessengerRequest = Convert.ToBase64String(BinPayload);
				// The binary message travels as base64 text under the name DHSP inside a Messenger
				// device command, and that XML in turn becomes the data parameter of a
				// SendToDevice request.
				C4DeviceCommandParams.Add("DHSP", base64MessengerRequest);

				//Constructing the device message
				var c4DeviceMessenger = DeviceCommand.ToXml(commandName, C4DeviceCommandParams);

				ParameterCollection C4SendToDeviceMessageParams = new ParameterCollection();

				//Constructing the C4 Payload
				C4SendToDeviceMessageParams.Add("iddevice", deviceId);
				C4SendToDeviceMessageParams.Add("data", c4DeviceMessenger);

				payload = C4SoapMessage.ToXml("SendToDevice", C4SendToDeviceMessageParams, false);

				// One extra byte is allocated and left 0, so the UTF-8 XML ends with a NUL
				// terminator; a 100-byte UTF-8 payload gives a 101-byte buffer.
				var XMLBuffer = new byte[System.Text.Encoding.UTF8.GetByteCount(payload)+1];
				System.Text.Encoding.UTF8.GetBytes(payload, 0, payload.Length, XMLBuffer,0);
				XMLBuffer[XMLBuffer.Length - 1] = 0;

				return XMLBuffer;
			}
		}

		public string XmlPayload
		{
			get
			{
				string strPayload = string.Empty;
				eCM_DHSP_ErrorCodes eDHSPErrorCode = eCM_DHSP_ErrorCodes.DHSP_VALID;

				// An empty Payload is taken as not yet serialized, so reading this property may
				// fill Payload from DHSPMsg; if serializing fails, the empty string is returned.
				if ( this.Payload.Length == 0 )
				{
					eDHSPErrorCode = Serialize();
				}

				if ( eDHSPErrorCode == eCM_DHSP_ErrorCodes.DHSP_VALID )
				{
					Hex objHex = new Hex();
					objHex.ConvertByteArrayToHexDisplayString(this.Payload, ref strPayload);
				}
				
				return strPayload;
			}
			set
			{
				// Parses hex display text back into bytes and replaces Payload without touching
				// DHSPMsg.
				this.Payload = new Hex(value).ToBytes();
			}
		}

		public eCM_DHSP_ErrorCodes Serialize()
		{
			return SerializeMsg( ref DHSPMsg, ref Payload );
		}

		public eCM_DHSP_ErrorCodes SerializeExtended()
		{
			// The header buffer is sized from the marshaled size of DHSPMsgExtendedHdr.
			EXTHeaderPayload = new byte[Marshal.SizeOf(DHSPMsgExtendedHdr)];
			eCM_DHSP_ErrorCodes eReturnCode = SerializeExtendedHeader( ref DHSPMsgExtendedHdr, ref EXTHeaderPayload );
			if( eReturnCode == eCM_DHSP_ErrorCodes.DHSP_VALID )
			{
				if( EXTHeaderPayload == null )
				{
					return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
				}
				// Serialize refreshes Payload from DHSPMsg, and EXTPayload becomes header followed
				// by body: a 12-byte header and a 20-byte body give 32 bytes, with the body
				// starting at offset 12.
				Serialize();
				EXTPayload = new byte[EXTHeaderPayload.Length+Payload.Length];
				EXTHeaderPayload.CopyTo( EXTPayload, 0 );
				Payload.CopyTo( EXTPayload, EXTHeaderPayload.Length );
			}
			return eReturnCode;
		}

		public byte[] BinExtHeaderPayload
		{
			get
			{
				return EXTHeaderPayload;
			}
			set
			{
				EXTHeaderPayload = value;
			}
		}

		public byte[] BinPayload
		{
			get
			{
				return Payload;
			}
			set
			{
				Payload = value;
			}
		}

		public byte[] BinEXTPayload
		{
			get
			{
				return EXTPayload;
			}
			set
			{
				EXTPayload = value;
				// Everything after the extended header becomes Payload: with a 12-byte header and
				// a 30-byte buffer, bytes 12..29 fill an 18-byte Payload. A buffer no longer than
				// the header leaves Payload as it was.
				int iExtHdrSize = Marshal.SizeOf(DHSPMsgExtendedHdr);
				if( EXTPayload.Length > iExtHdrSize )
				{
					Payload = new byte[EXTPayload.Length-iExtHdrSize];
					for( int i = iExtHdrSize; i < EXTPayload.Length; i++ )
					{
						Payload[i-iExtHdrSize] = EXTPayload[i];
					}
				}
			}
		}

		public eCM_DHSP_ErrorCodes DeSerializeHeader()
		{
			// Same as DeSerialize, but passes true as the last argument of DeSerializeMsg.
			return DeSerializeMsg( ref Payload, ref DHSPMsg, true );
		}
		public eCM_DHSP_ErrorCodes DeSerialize()
		{
			return DeSerializeMsg( ref Payload, ref DHSPMsg, false );
		}

		public eCM_DHSP_ErrorCodes DeSerializeXML(byte [] RecvBuffer)
		{
			// Replaces Payload with the DHSP bytes taken from the received XML buffer, then
			// decodes them into DHSPMsg.
			Payload = DeserializeXMLDHSP(RecvBuffer);
			return DeSerializeMsg( ref Payload, ref DHSPMsg, false );			
		}

		public eCM_DHSP_ErrorCodes DeSerializeXMLRequest(byte [] RecvBuffer)
		{
			Payload = DeserializeXMLDHSPRequest(RecvBuffer);
			return DeSerializeMsg( ref Payload, ref DHSPMsg, false );			
		}

		public eCM_DHSP_ErrorCodes DeSerializeExtended()
		{   
			// Expects EXTPayload and Payload to be filled, as the BinEXTPayload setter does. The
			// body is decoded only when the header decodes; the header is then serialized again
			// into EXTHeaderPayload, and that result is returned instead of the header decode
			// result.
			eCM_DHSP_ErrorCodes eReturnCode = DeSerializeExtendedHeader( ref EXTPayload, ref DHSPMsgExtendedHdr );
			if( eReturnCode == eCM_DHSP_ErrorCodes.DHSP_VALID )
			{
				DeSerialize();
			}
			EXTHeaderPayload = new byte[Marshal.SizeOf(DHSPMsgExtendedHdr)];
			return SerializeExtendedHeader( ref DHSPMsgExtendedHdr, ref EXTHeaderPayload );
		}

		public eMHAL_HUB_CLASS eHubClass
		{
			get
			{
				UInt32 iTmp;
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					iTmp = DHSPMsg.MHAL_msg.bulk.MHAL_hdr.MHAL_hubClass;
				}
				else
				{
					iTmp = DHSPMsg.MHAL_msg.msg.MHAL_hdr.MHAL_hubClass;
				}
				// Raw values at or beyond HUB_CLASS_LAST are reported as HUB_CLASS_LAST instead of
				// being cast to an undefined member.
				if( iTmp < (uint)eMHAL_HUB_CLASS.HUB_CLASS_LAST )
				{
					return (eMHAL_HUB_CLASS)Enum.ToObject(typeof(eMHAL_HUB_CLASS),iTmp);
				}
				else
				{
					return eMHAL_HUB_CLASS.HUB_CLASS_LAST;
				}
			}
			set
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.MHAL_hubClass = (uint)value;
				}
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.MHAL_hubClass = (uint)value;
				}
			}
		}

		public DateTime dtServerTime
		{
			get
			{
				return m_serverTime;
			}
			set
			{
				m_serverTime = value;
			}
		}

		public DateTime dtMsgTimestamp
		{
			get
			{
				// Any exception while reading or converting the raw timestamp yields
				// DateTime.MinValue.
				try
				{
					UInt32 uiTmp;

					if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
					{
						uiTmp = DHSPMsg.MHAL_msg.bulk.MHAL_hdr.msgTimestamp;
					}
					else
					{
						uiTmp = DHSPMsg.MHAL_msg.msg.MHAL_hdr.msgTimestamp;
					}
					
					return ConvertToDateTime(uiTmp);
				}
				catch(Exception e)
				{
					LogExceptionMsg(e);
				}
				return DateTime.MinValue;

			}
			set
			{

				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.msgTimestamp = ConvertDateTimeToMessenger(value);
				}
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.msgTimestamp = ConvertDateTimeToMessenger(value);
				}
			}
		}
		
		public DateTime dtMsgExpiryTimestamp
		{
			get
			{
				try
				{
					UInt32 uiTmp;

					// The header stores expiry as an offset from msgTimestamp, so the absolute
					// expiry is their sum: timestamp 1000 plus expiryTime 600 converts 1600.
					if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
					{
						uiTmp = DHSPMsg.MHAL_msg.bulk.MHAL_hdr.expiryTime;
						uiTmp += DHSPMsg.MHAL_msg.bulk.MHAL_hdr.msgTimestamp;
					}
					else
					{
						uiTmp = DHSPMsg.MHAL_msg.msg.MHAL_hdr.expiryTime;
						uiTmp += DHSPMsg.MHAL_msg.msg.MHAL_hdr.msgTimestamp;
					}

					return ConvertToDateTime(uiTmp);
				}
				catch( Exception e)
				{
					LogExceptionMsg(e);
				}
				return DateTime.MinValue;

			}
			set
			{
				// Set msgTimestamp first, because the stored offset is the new expiry minus the
				// current timestamp: 1600 - 1000 stores 600.
				UInt32 uiTmp=0;
				try
				{
					uiTmp = ConvertDateTimeToMessenger(value);
					if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
					{
						uiTmp -= DHSPMsg.MHAL_msg.bulk.MHAL_hdr.msgTimestamp;
						DHSPMsg.MHAL_msg.bulk.MHAL_hdr.expiryTime = uiTmp;
					}
					else
					{
						uiTmp -= DHSPMsg.MHAL_msg.msg.MHAL_hdr.msgTimestamp;
						DHSPMsg.MHAL_msg.msg.MHAL_hdr.expiryTime = uiTmp;
					}
				}
				catch( Exception e)
				{
					LogExceptionMsg(e);
				}
			}

		}

		/// <summary>
		/// Has an empty body, so callers go on with their own fallback values.
		/// </summary>
		private static void LogExceptionMsg(Exception e)
		{
		}

		public eMHAL_MSG_TYPE eMessageType
		{
			get
			{
				// Through IsBulkMsg, this type decides which header variant every other header
				// accessor uses, so set it before them.
				return DHSPMsg.MHAL_msgType;
			}
			set
			{
				DHSPMsg.MHAL_msgType = value;			
			}
		}

		public eMHAL_HUB_ERROR_CODE eHubErrorCode
		{
			get
			{
				// Always read from and written to the regular message variant, whatever the
				// message type.
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubError;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.hubError = value;
			}
		}

		public UInt32 TransactionID
		{
			get
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					return DHSPMsg.MHAL_msg.bulk.MHAL_hdr.transactionID;
				}
				else
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_hdr.transactionID;
				}
			}
			set
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.transactionID = value;
				}
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.transactionID = value;
				}
			}
		}

		public UInt16 HubID
		{
			get
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					return DHSPMsg.MHAL_msg.bulk.MHAL_hdr.hubID;
				}
				else
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_hdr.hubID;
				}
			}
			set
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.hubID = value;
				}
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.hubID = value;
				}
			}
		}

		public UInt16 DeviceID
		{
			get
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					return DHSPMsg.MHAL_msg.bulk.MHAL_hdr.deviceID;
				}
				else
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_hdr.deviceID;
				}
			}
			set
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.deviceID = value;
				}
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.deviceID = value;
				}
			}
		}

		public UInt32 ExternalDeviceID
		{
			get
			{
				// The external id lives in a different field for each message type: the
				// commissioning data for hub commissioning, the hubStart or deviceAssign body, or
				// else the regular header.
				if( DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB )
				{
					return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.externalDeviceID;
				}
				else if( DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START )
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.externalID;
				}
				else if( DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN )
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.externalID;
				}
				else
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_hdr.ExternalDeviceID;
				}
			}
			set
			{
				if( DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.externalDeviceID = value;
				}
				else if( DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START )
				{
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.externalID = value;
				}
				else if( DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN )
				{
					DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.externalID = value;
				}			
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.ExternalDeviceID = value;
				}
			}
		}
		public byte DeviceJoiningFlag
		{
			get
			{
				// Only device-assign messages carry these flags; other types read 0 and ignore
				// writes.
				if( DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN )
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.flags;
				}
				return 0;
			}
			set
			{
				if( DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN  )
				{
					DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.flags = value;
				}			
			}
		}

		public bool DeviceAssignIsDeviceJoin
		{
			get
			{
				// Bit 0 of the flags marks a join: flags 0x01 or 0x03 give true, 0x02 gives false.
				return (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN) &&
							((DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.flags & 1) > 0);
			}
		}

		public bool DeviceAssignIsDeviceLeave
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN)
				{
					byte bData = DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.flags;
					byte DEV_LEAVE_NETWORK = (byte)eDeviceAssocFlag.MHAL_DEVICE_OFFLINE_FLAG; //a device that left the network is marked offline
					return ((bData & DEV_LEAVE_NETWORK) > 0);
				}
				else
					return false;
			}
		}

		public byte DeviceType
		{
			get
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					return DHSPMsg.MHAL_msg.bulk.MHAL_hdr.deviceType;
				}
				else
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_hdr.deviceType;
				}
			}
			set
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.deviceType = value;
				}
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.deviceType = value;
				}
			}
		}		
		public byte Priority
		{
			get
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					return DHSPMsg.MHAL_msg.bulk.MHAL_hdr.priority;
				}
				else
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_hdr.priority;
				}
			}
			set
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.priority = value;
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.unused1 = 0x99; // pad alignment byte
				}
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.priority = value;
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.unused1 = 0x99; // pad alignment byte
				}
			}
		}

		public void InitDeviceStatus()
		{
			// Resets the bulk device status to zeros with a new 32-entry device table.
			DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus = new MHAL_DEVICE_STATUS(); 
			DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.deviceInfo = new MHAL_DEVICE_INFO[32];
			DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.hubDate = 0;
			DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.majorVer = 0;
			DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.minorVer = 0;
			DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.numDevices = 0;
		}

		public void SetDeviceStatus(ref DeviceStatus objDeviceStatus)
		{
			// error checking
			if( object.Equals(objDeviceStatus,null) )
			{
				return;
			}

			try 
			{
                    // The device table is rebuilt with 32 entries; objDeviceStatus.arDeviceInfo
                    // needs at least 32 entries, since a shorter array throws and the empty catch
                    // leaves the table only partly filled.
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus = new MHAL_DEVICE_STATUS();
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.deviceInfo = new MHAL_DEVICE_INFO[32];
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.hubDate = objDeviceStatus.hubDate;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.majorVer = objDeviceStatus.majorVer;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.minorVer = objDeviceStatus.minorVer;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.numDevices = objDeviceStatus.numDevices;
                    
                    for (int i = 0; i < 32; i++)
                    {
                        var objDeviceInfo = new DeviceInfo();
                        var msgDeviceInfo = new MHAL_DEVICE_INFO();

                        msgDeviceInfo = DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.deviceInfo[i];
                        objDeviceInfo = objDeviceStatus.arDeviceInfo[i];

                        msgDeviceInfo.deviceID = objDeviceInfo.deviceID;
                        msgDeviceInfo.deviceType = objDeviceInfo.deviceType;
                        msgDeviceInfo.devStatus = objDeviceInfo.eStatus;
                        // LastComm goes through ConvertDateTimeToMessenger, the same conversion
                        // the timestamp setters use.
                        msgDeviceInfo.lastComm = ConvertDateTimeToMessenger(objDeviceInfo.LastComm);
                        msgDeviceInfo.pendingMsgs = objDeviceInfo.pendingMsgs;
                        msgDeviceInfo.commStatus = objDeviceInfo.commStatus;

                        // Writes the filled entry back into slot i of the table.
                        DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.deviceInfo[i] = msgDeviceInfo;
                    }
                }
                catch (Exception)
                {
                }
        }

        public byte MessageTag
		{
			get
			{
				// Like the other header fields, the tag comes from the bulk or regular header
				// according to the message type.
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					return DHSPMsg.MHAL_msg.bulk.MHAL_hdr.msgTag;
				}
				else
				{
					return DHSPMsg.MHAL_msg.msg.MHAL_hdr.msgTag;
				}
			}
			set
			{
				if( IsBulkMsg(DHSPMsg.MHAL_msgType) == true )
				{
					DHSPMsg.MHAL_msg.bulk.MHAL_hdr.msgTag = value;
				}
				else
				{
					DHSPMsg.MHAL_msg.msg.MHAL_hdr.msgTag = value;
				}
			}
		}
	}
}
