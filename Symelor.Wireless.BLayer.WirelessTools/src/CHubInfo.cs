/*
 * Holds the state of one hub as a serializable, mutable record: its network endpoint, MAC,
 * identifiers, status, name, RF, join and device flags, and ping bookkeeping. Each property reads
 * or writes its backing field directly, with no validation or change notification, so keeping the
 * values consistent is up to callers. Init resets the identity, status, address, MAC and ping
 * fields. The constructor only chains to the base constructor.
 */
using System;
using System.Net;

namespace Symelor.Wireless.BLayer.WirelessTools
{
	[Serializable]
	public class CHubInfo : CBaseWorkingClass
	{
        #region Private Members
		private uint					m_HubID;
		private eMHAL_HUB_CLASS			m_eHubClass;
		private IPAddress				m_HubIPAddress;
		private uint					m_HubPort;
		/// <summary>
		/// Created as six bytes so that Init can zero it in place. The MACAddress setter can
		/// replace it with an array of any length, or with null.
		/// </summary>
		private byte[]					m_MACAddress = new byte[ 6 ];
        private uint                    m_PropertyID;
		private uint					m_ExternalDeviceID;
		private uint					m_DeviceID;
        private eHUBSTATUS              m_eHubStatus;
        private string                  m_strHubName = string.Empty;
        private DateTime                m_LastHubCommunicationTime;
        private DateTime                m_LastPingSucceededDateTime;
        private UInt32                  m_PingFailedCount;
        private bool                    m_RFOn = false;
        private bool                    m_JoinOn = false;
        private bool                    m_HasDevices = false;
        #endregion

        #region Public Properties
        /// <summary>
        /// This auto-property has no named field, and Init does not reset it, so it stays false
        /// until a caller sets it.
        /// </summary>
        public bool NeedsTransform
        {
            get;
            set;
        }

        public uint HubID
        {
            get
            {
                return m_HubID;
            }

            set
            {
                m_HubID = value;
            }
        }

        public eHUBSTATUS eHubStatus
        {
            get
            {
                return m_eHubStatus;
            }

            set
            {
                m_eHubStatus = value;
            }
        }

        public eMHAL_HUB_CLASS eHubClass
        {
            get
            {
                return m_eHubClass;
            }

            set
            {
                m_eHubClass = value;
            }
        }

        public IPAddress HubIPAddress
        {
            get
            {
                return m_HubIPAddress;
            }

            set
            {
                m_HubIPAddress = value;
            }
        }

		public uint HubPort
		{
			get
			{
				return m_HubPort;
			}

			set
			{
				m_HubPort = value;
			}
		}

        /// <summary>
        /// The getter returns the live array, not a copy, so a caller writing into the result
        /// changes this hub's MAC. The setter stores the caller's array reference in the same way.
        /// </summary>
        public byte[] MACAddress
        {
            get
            {
                return m_MACAddress;
            }

            set
            {
                m_MACAddress = value;
            }
        }

        public uint PropertyID
        {
            get
            {
                return m_PropertyID;
            }

            set
            {
                m_PropertyID = value;
            }
        }

		public uint ExternalDeviceID
		{
			get
			{
				return m_ExternalDeviceID;
			}

			set
			{
				m_ExternalDeviceID = value;
			}
		}

		public uint DeviceID
		{
			get
			{
				return m_DeviceID;
			}

			set
			{
				m_DeviceID = value;
			}
		}

		public bool RFOn
		{
			get
			{
				return m_RFOn;
			}

			set
			{
				m_RFOn = value;
			}
		}

		public bool JoinOn
		{
			get
			{
				return m_JoinOn;
			}

			set
			{
				m_JoinOn = value;
			}
		}

		public bool bHasDevices
		{
			get
			{
				return m_HasDevices;
			}

			set
			{
				m_HasDevices = value;
			}
		}

        public string strHubName
        {
            get
            {
                return m_strHubName;
            }
            set
            {
                m_strHubName = value;
            }
        }

		public DateTime LastHubCommunicationTime
		{
			get
			{
				return m_LastHubCommunicationTime;
			}

			set
			{
				m_LastHubCommunicationTime = value;
			}
		}

        public DateTime LastPingSucceededDateTime
        {
            get
            {
                return m_LastPingSucceededDateTime;
            }

            set
            {
                m_LastPingSucceededDateTime = value;
            }
        }

        public uint PingFailedCount
        {
            get
            {
                return m_PingFailedCount;
            }

            set
            {
                m_PingFailedCount = value;
            }
        }

        #endregion

		public CHubInfo() : base()
		{
		}

		/// <summary>
		/// Resets the hub ID, property ID, status, address, MAC and ping fields, then always
		/// returns true. The port, hub class, device IDs, name, last communication time and the RF,
		/// join and has-devices flags keep whatever values they had.
		/// </summary>
		public override bool Init()
		{
			m_HubID = 0;
			m_eHubStatus = eHUBSTATUS.HUBSTS_UNKNOWN;
			m_HubIPAddress = IPAddress.None ;
			// Set to the current time rather than DateTime.MinValue, so any elapsed time since the
			// last good ping is measured from Init.
			m_LastPingSucceededDateTime = DateTime.Now;
			m_PingFailedCount = 0;
			// Writes indexes 0 to 5 into the existing array. If MACAddress was replaced with a
			// shorter array or with null, Init throws here instead of returning.
			m_MACAddress[ 0 ] = 0;
			m_MACAddress[ 1 ] = 0;
			m_MACAddress[ 2 ] = 0;
			m_MACAddress[ 3 ] = 0;
			m_MACAddress[ 4 ] = 0;
			m_MACAddress[ 5 ] = 0;
            m_PropertyID = 0;
			return true;
		}

	}
}
