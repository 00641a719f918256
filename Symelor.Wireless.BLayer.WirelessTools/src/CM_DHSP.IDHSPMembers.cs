using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
	public partial class CM_DHSP : CBaseWorkingClass, ICloneable, IDHSP
	{
#region IDHSP Members

		/// <summary>
		/// Reads or writes the six hub MAC bytes from whichever of three layouts matches the
		/// message type; the first matching check wins, and the INTERNAL_HUB_ADDED type uses the
		/// hubCommissioningRequest layout.
		/// </summary>
		public byte[] HubMACAddress
		{
			get
			{
				// The getter builds a new 6-byte array on each call, so changing the returned
				// array does not change the message.
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					return new byte[] { DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC1, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC2, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC3, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC4, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC5, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC6 };

				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN)
					return new byte[] { DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC1, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC2, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC3, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC4, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC5, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC6 };

				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_ADDED)
					return new byte[] { DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC1, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC2, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC3, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC4, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC5, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC6 };

				// Any other message type has no hub MAC here, so callers must handle null.
				return null;
			}
			set
			{
				// The setter reads value[0] through value[5], so the array must hold at least six
				// bytes or the indexing throws. On an unmatched type nothing is written and no
				// error is raised.
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
				{
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC1 = value[0];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC2 = value[1];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC3 = value[2];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC4 = value[3];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC5 = value[4];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubMAC6 = value[5];
					return;
				}

				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN)
				{
					DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC1 = value[0];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC2 = value[1];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC3 = value[2];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC4 = value[3];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC5 = value[4];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.hubMAC6 = value[5];
					return;
				}

				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_ADDED)
				{
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC1 = value[0];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC2 = value[1];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC3 = value[2];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC4 = value[3];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC5 = value[4];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC6 = value[5];
					return;
				}
			}
		}

		/// <summary>
		/// Gives the raw stored time value, with no conversion, next to the converted DateTime view
		/// below.
		/// </summary>
		public uint SetGetLockTimeCurrentTimeRaw
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.currentTime;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.currentTime = value;
			}
		}

		/// <summary>
		/// Reads and writes the same dateTime.currentTime field as the raw property, but passes it
		/// through ConvertToDateTime and ConvertDateTimeToMessenger.
		/// </summary>
		public DateTime SetGetLockTimeCurrentTime
		{
			get
			{
				return ConvertToDateTime(DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.currentTime);
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.currentTime = ConvertDateTimeToMessenger(value);
			}
		}

		/// <summary>
		/// None of the dateTime properties check MHAL_msgType, so they read and write that layout
		/// even when another message type is loaded.
		/// </summary>
		public uint SetGetLockTimeDateTimeEventMask
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.eDateTimeEventFilter;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.eDateTimeEventFilter = value;
			}
		}

		/// <summary>
		/// Stores the same dateTime.set byte as SetGetHubTimeSet, so setting one also changes the
		/// other.
		/// </summary>
		public byte SetGetLockTimeSet
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.set;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.set = value;
			}
		}

		/// <summary>
		/// The four door-ajar periods below pass single bytes straight through to the dateTime
		/// layout, with no range check.
		/// </summary>
		public byte SetGetGuestDoorAjarShortPeriod
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.GuestDoorAjarShortPeriod;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.GuestDoorAjarShortPeriod = value;
			}
		}

		public byte SetGetGuestDoorAjarLongPeriod
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.GuestDoorAjarLongPeriod;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.GuestDoorAjarLongPeriod = value;
			}
		}

		public byte SetGetStaffDoorAjarShortPeriod
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.StaffDoorAjarShortPeriod;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.StaffDoorAjarShortPeriod = value;
			}
		}

		public byte SetGetStaffDoorAjarLongPeriod
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.StaffDoorAjarLongPeriod;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.StaffDoorAjarLongPeriod = value;
			}
		}

		/// <summary>
		/// Passes the 32-bit mask through unchanged; how the bits are used is not decided here.
		/// </summary>
		public uint SetGetGuestLevelsMask
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.GuestLevelsMask;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.GuestLevelsMask = value;
			}
		}

		/// <summary>
		/// Stores the byte as given, so no units or limits are applied here.
		/// </summary>
		public byte SetGetWakeUpInterval
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.WakeUpInterval;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.WakeUpInterval = value;
			}
		}

		/// <summary>
		/// A ushort pass-through, so the offset cannot be negative in this field.
		/// </summary>
		public ushort SetGetUTC_offset
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.UTC_offset;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.UTC_offset = value;
			}
		}


		/// <summary>
		/// The HubTime properties reach the same dateTime fields as the LockTime ones. Setting
		/// SetGetHubTimeCurrentTime therefore also changes SetGetLockTimeCurrentTime and
		/// SetGetLockTimeCurrentTimeRaw.
		/// </summary>
		public DateTime SetGetHubTimeCurrentTime
		{
			get
			{
				return ConvertToDateTime(DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.currentTime);
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.currentTime = ConvertDateTimeToMessenger(value);
			}
		}

		/// <summary>
		/// Aliases the same eDateTimeEventFilter field as SetGetLockTimeDateTimeEventMask.
		/// </summary>
		public uint SetGetHubTimeDateTimeEventMask
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.eDateTimeEventFilter;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.eDateTimeEventFilter = value;
			}
		}

		public byte SetGetHubTimeSet
		{
			get
			{
				return DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.set;
			}
			set
			{
				DHSPMsg.MHAL_msg.msg.MHAL_msg.dateTime.set = value;
			}
		}




		/// <summary>
		/// Reads the same hubCommissioningRequest MAC fields that HubMACAddress reads for
		/// INTERNAL_HUB_ADDED, but only when the type is INTERNAL_COMMISSIONING_REQUESTED.
		/// </summary>
		public byte[] HubCommissioningRequestMACAddress
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					return new byte[] { DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC1, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC2, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC3, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC4,
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC5, 
										DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC6 };

				return null;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
				{
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC1 = value[0];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC2 = value[1];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC3 = value[2];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC4 = value[3];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC5 = value[4];
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubMAC6 = value[5];
				}
			}
		}

		/// <summary>
		/// Returns 0 for any other message type, so a stored ID of 0 cannot be told apart from a
		/// type mismatch.
		/// </summary>
		public uint HubCommissioningRequestDeviceID
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.DeviceID;
				else
					return 0;
			}
			// On a type mismatch the setter still writes, but it stores 0 instead of the value. It
			// does not leave the field as it was.
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.DeviceID = value;
				else
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.DeviceID = 0;
			}
		}

		/// <summary>
		/// Follows the same rule as the device ID: a real value on a matching type, and 0 otherwise
		/// for both get and set.
		/// </summary>
		public uint HubCommissioningRequestHubPort
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubPort;
				else
					return 0;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubPort = value;
				else
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubPort = 0;
			}
		}

		/// <summary>
		/// The setter clears ExternalID to 0 when the type does not match, the same as the two
		/// properties above.
		/// </summary>
		public uint HubCommissioningRequestExternalID
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.ExternalID;
				else
					return 0;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.ExternalID = value;
				else
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.ExternalID = 0;
			}
		}

		/// <summary>
		/// IPAddress(long) takes the first octet from the lowest byte of the value, so a hubIP of
		/// 0x0A01A8C0 reads back as 192.168.1.10.
		/// </summary>
		public System.Net.IPAddress HubCommissioningRequestIPAddress
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					return new System.Net.IPAddress(DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubIP);
				else
					return new System.Net.IPAddress(0);

			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
				{
					// Only bytes 0 to 3 of the address are used, so an IPv4 address is expected. A
					// null value throws here.
					var bytes = value.GetAddressBytes();
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubIP = (uint)bytes[3] << 24;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubIP |= (uint)bytes[2] << 16;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubIP |= (uint)bytes[1] << 8;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.hubIP |= (uint)bytes[0];
				}
			}
		}

		public System.Net.IPAddress HubCommissioningTargetIPAddress
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
					return new System.Net.IPAddress(DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.targetHubIP);
				else
					return new System.Net.IPAddress(0);
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED)
				{
					var bytes = value.GetAddressBytes();
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.targetHubIP = (uint)bytes[3] << 24;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.targetHubIP |= (uint)bytes[2] << 16;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.targetHubIP |= (uint)bytes[1] << 8;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest.targetHubIP |= (uint)bytes[0];
				}
			}
		}

		/// <summary>
		/// Only the commission-hub type reaches the bulk commData layout; other types read 0, and
		/// sets on them are ignored.
		/// </summary>
		public UInt16 CommissionPanID
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.panID;
				else
					return 0;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.panID = value;
			}
		}

		/// <summary>
		/// The commission properties share one 60-byte buffer. Bytes 0 to 7 hold the extended PAN
		/// ID, bytes 8 to 27 the 20-byte server name, and bytes 28 to 59 the 32-byte security key
		/// (8 + 20 + 32 = 60).
		/// </summary>
		public byte[] CommissionExtendedPanID
		{
			get
			{
				// The getter needs the shared buffer to exist; Array.Copy throws if it is still
				// null.
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					var extendPanID = new byte[8];

					Array.Copy(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey,
						0,
						extendPanID,
						0,
						8);

					return extendPanID;
				}
				else
					return null;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					// Each of the three setters creates the shared buffer when it is null, so they
					// can be called in any order.
					if (DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey == null)
						DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey = new byte[60];

					// Copies value.Length bytes with no limit. A 10-byte value would write its
					// last two bytes over the start of the server name, so callers should pass
					// exactly 8 bytes.
					Array.Copy(value,
						0,
						DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey,
						0,
						value.Length);
				}
			}
		}

		/// <summary>
		/// Gives bytes 8 to 27 of the shared buffer as a new 20-byte array; no text decoding is
		/// done here.
		/// </summary>
		public byte[] CommissionMessengerServerName
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					// A fixed length of 20 is returned whatever the name's real length is, so
					// unused bytes come back as they are stored.
					var messengerServerName = new byte[20];

					Array.Copy(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey,
						8,
						messengerServerName,
						0,
						20);

					return messengerServerName;
				}
				else
					return null;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					if (DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey == null)
						DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey = new byte[60];

					// Writes from offset 8, so a value longer than 20 bytes runs on into the
					// security key area, and one longer than 52 bytes goes past the buffer and
					// Array.Copy throws.
					Array.Copy(value,
						0,
						DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey,
						8,
						value.Length);
				}
			}
		}

		/// <summary>
		/// Gives the last 32 bytes of the shared buffer, from offset 28.
		/// </summary>
		public byte[] CommissionSecurityKey
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					// A fresh copy is returned, so the stored key is not changed through the
					// result.
					var securityKey = new byte[32];

					Array.Copy(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey,
						28,
						securityKey,
						0,
						32);

					return securityKey;
				}
				else
					return null;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					if (DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey == null)
						DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey = new byte[60];

					// Writes from offset 28; 32 bytes fill the buffer exactly, and a longer value
					// runs past the end of the 60-byte buffer, so Array.Copy throws.
					Array.Copy(value,
						0,
						DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.extPANID_MessengerServerName_SecurityKey,
						28,
						value.Length);
				}
			}
		}

		/// <summary>
		/// Signed, so negative power values are kept as given; other message types read 0.
		/// </summary>
		public sbyte CommissionTxPower
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.txPower;
				else
					return 0;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.txPower = value;
			}
		}

		/// <summary>
		/// A byte pass-through for the commission-hub type only; no channel range is checked here.
		/// </summary>
		public byte CommissionRadioChannel
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.radioChannel;
				else
					return 0;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.radioChannel = value;
			}
		}

		/// <summary>
		/// Accepts the renew-IP message type as well as hub start, and reads both through the
		/// hubStart layout.
		/// </summary>
		public System.Net.IPAddress HubStartIP
		{
			get
			{
				// Uses the same low-byte-first packing as the commissioning-request addresses, so
				// the octets round-trip through IPAddress(long).
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_RENEW_HUB_IP_MESSAGE ||
					DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					return new System.Net.IPAddress(DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubIP);
				else
					return new System.Net.IPAddress(0);
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_RENEW_HUB_IP_MESSAGE ||
					DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
				{
					var bytes = value.GetAddressBytes();
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubIP = (uint)bytes[3] << 24;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubIP |= (uint)bytes[2] << 16;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubIP |= (uint)bytes[1] << 8;
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubIP |= (uint)bytes[0];
				}
			}
		}

		/// <summary>
		/// Only the hub-start type is accepted here, even though HubStartIP also accepts the
		/// renew-IP type.
		/// </summary>
		public uint HubStartHubPort
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubPort;
				else
					return 0;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubPort = value;
			}
		}

		/// <summary>
		/// Unlike the port and property ID, the setter clears externalID to 0 on a type mismatch.
		/// </summary>
		public uint HubStartExternalID
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.externalID;
				else
					return 0;
			}
			// Writing under a mismatched type still changes the hubStart layout, by storing 0.
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.externalID = value;
				else
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.externalID = 0;
			}
		}

		/// <summary>
		/// Returns 0 and ignores sets for any type but hub start.
		/// </summary>
		public UInt16 HubStartPropertyID
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubPropertyID;
				else
					return 0;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.hubPropertyID = value;
			}
		}

		/// <summary>
		/// The flag byte is passed through whole; no single bits are read here.
		/// </summary>
		public byte HubStartMHALFlags
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					return DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.MHAL_flags;
				else
					return 0;
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START)
					DHSPMsg.MHAL_msg.msg.MHAL_msg.hubStart.MHAL_flags = value;
			}
		}

		/// <summary>
		/// Also accepts the internal commissioning-request type, and then reads the bulk commData
		/// layout for that type too.
		/// </summary>
		public System.Net.IPAddress CommissionHostIP
		{
			get
			{
				// commData addresses keep the first octet in the highest byte: hostIP 0xC0A8010A
				// gives the bytes C0, A8, 01, 0A, which read as 192.168.1.10.
				if ((DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB) ||
					(DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED))
					return new System.Net.IPAddress(new Byte[]
						{ 	(byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostIP >> 24),
							(byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostIP >> 16),
							(byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostIP >> 8),
							(byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostIP) });
				else
					return new System.Net.IPAddress(0);
			}
			set
			{
				if ((DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB) ||
					(DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED))
				{
					// Packs high byte first to match the getter; this is the reverse of the
					// hubStart and hubCommissioningRequest fields, so values must not be copied
					// between the two groups without swapping.
					var bytes = value.GetAddressBytes();
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostIP = (uint)bytes[0] << 24;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostIP |= (uint)bytes[1] << 16;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostIP |= (uint)bytes[2] << 8;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostIP |= (uint)bytes[3];
				}
			}
		}

		/// <summary>
		/// Uses the same high-byte-first packing as CommissionHostIP, but only for the
		/// commission-hub type.
		/// </summary>
		public System.Net.IPAddress CommissionHubIP
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					return new System.Net.IPAddress(new Byte[]
						{ 	(byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP >> 24),
							(byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP >> 16),
							(byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP >> 8),
							(byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP) });
				else
					return new System.Net.IPAddress(0);

			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					var bytes = value.GetAddressBytes();
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP = (uint)bytes[0] << 24;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP |= (uint)bytes[1] << 16;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP |= (uint)bytes[2] << 8;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP |= (uint)bytes[3];
				}
			}
		}

		/// <summary>
		/// Uses the same high-byte-first packing and commission-hub-only check as the hub and host
		/// addresses.
		/// </summary>
		public System.Net.IPAddress CommissionRegisteredHubIP
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					return new System.Net.IPAddress(new byte[]
						{ (byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP >> 24),
						  (byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP >> 16),
						  (byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP >> 8),
						  (byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP) });
				else
					return new System.Net.IPAddress(0);
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					var bytes = value.GetAddressBytes();
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP = (uint)bytes[0] << 24;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP |= (uint)bytes[1] << 16;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP |= (uint)bytes[2] << 8;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP |= (uint)bytes[3];
				}
			}
		}

		public System.Net.IPAddress CommissionGatewayIP
		{
			get
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					return new System.Net.IPAddress(new byte[]
						{ (byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP >> 24),
						  (byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP >> 16),
						  (byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP >> 8),
						  (byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP) });
				else
					return new System.Net.IPAddress(0);
			}
			set
			{
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
				{
					var bytes = value.GetAddressBytes();
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP = (uint)bytes[0] << 24;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP |= (uint)bytes[1] << 16;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP |= (uint)bytes[2] << 8;
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP |= (uint)bytes[3];
				}
			}
		}

	}
#endregion
}
