using System;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Whether a date/time message sets or reads the clock (its set byte).
    /// </summary>
    public enum eMHAL_LOCK_TIME_SET : byte
    {
        MHAL_LOCK_TIME_GET = 0,
        MHAL_LOCK_TIME_SET = 1
    }

    /// <summary>
    /// The rest of CM_DHSP: the remaining commissioning fields, the key data of a key update,
    /// and the hub statistics.
    /// </summary>
    public partial class CM_DHSP
    {
        public static readonly HexEncoding HexEncoder = new HexEncoding();

        private bool IsCommission
        {
            get { return DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB; }
        }

        public UInt32 CommissionHostPort
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostPort : 0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostPort = value; }
        }

        public UInt32 CommissionHubPort
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubPort : 0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubPort = value; }
        }

        public UInt32 CommissionNetMask
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask : 0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask = value; }
        }

        public UInt32 CommissionZigbeeChMask
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.ZigBee_Ch_Mask : 0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.ZigBee_Ch_Mask = value; }
        }

        public UInt16 CommissionHubID
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubID : (UInt16)0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubID = value; }
        }

        public UInt16 CommissionPropertyNumber
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.propertyNumber : (UInt16)0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.propertyNumber = value; }
        }

        public UInt32 CommissionEventMask
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.eventMask : 0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.eventMask = value; }
        }

        public byte CommissionHubDeviceStatusRefreshRate
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.deviceStatusUpdate : (byte)0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.deviceStatusUpdate = value; }
        }

        public byte CommissionMHALFlags
        {
            get { return IsCommission ? DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.MHAL_flags : (byte)0; }
            set { if (IsCommission) DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.MHAL_flags = value; }
        }

        private const int KeyDataSlots = 24;

        /// <summary>
        /// The 24 key bytes of a key update; empty for any other message. Setting takes at most
        /// 24 bytes and leaves keyLen as it is.
        /// </summary>
        public byte[] KeyData
        {
            get
            {
                if (DHSPMsg.MHAL_msgType != eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE)
                    return new byte[0];
                MHAL_KEYDATA key = DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData;
                byte[] raw = Serialize(key, Marshal.SizeOf(key));
                byte[] data = new byte[KeyDataSlots];
                Array.Copy(raw, data, KeyDataSlots);
                return data;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType != eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE || value == null)
                    return;
                MHAL_KEYDATA key = DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData;
                byte[] raw = Serialize(key, Marshal.SizeOf(key));
                Array.Clear(raw, 0, KeyDataSlots);
                Array.Copy(value, raw, Math.Min(KeyDataSlots, value.Length));
                object o = key;
                DeSerialize(ref raw, raw.Length, typeof(MHAL_KEYDATA), ref o);
                DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData = (MHAL_KEYDATA)o;
            }
        }

        public UInt32 KeyLen
        {
            get { return DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE ? DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyLen : 0; }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyLen = value;
            }
        }

        /// <summary>
        /// Puts hub statistics into the hub stats payload: up to 32 locks, and the uptime in
        /// seconds from its days, hours, minutes and seconds.
        /// </summary>
        public void SetHubStatsStatus(ref HubStatsStatus objHubStats)
        {
            if (objHubStats == null)
                return;
            MHAL_HUBSTATS_STATUS stats = new MHAL_HUBSTATS_STATUS();
            stats.data = new MHAL_LOCK_STATS[32];
            stats.numDevices = objHubStats.numDevices;
            stats.uptimeSeconds = (uint)(((objHubStats.numOfDaysUp * 24 + objHubStats.numOfHoursUp) * 60 + objHubStats.numOfMinUp) * 60 + objHubStats.numOfSecsUp);
            for (int i = 0; objHubStats.lockStatsData != null && i < objHubStats.lockStatsData.Length && i < stats.data.Length; i++)
            {
                LockStats ls = objHubStats.lockStatsData[i];
                if (ls == null)
                    continue;
                stats.data[i].RegDateTime = ConvertDateTimeToMessenger(ls.RegDateTime);
                stats.data[i].deviceID = ls.deviceID;
                stats.data[i].OfflineCT = ls.OfflineCT;
                stats.data[i].PollMissCT = ls.PollMissCT;
                stats.data[i].RSSIHubValue = (sbyte)ls.RSSIHubValue;
                stats.data[i].LockValue = (sbyte)ls.LockValue;
            }
            DHSPMsg.MHAL_msg.bulk.MHAL_msg.hubSTATSStatus = stats;
        }
    }
}
