/*
 * Turns a firmware-upgrade message into a list of numbered attributes and back, building on the
 * eDHSP base class. The byte in m_FirmwareUpdate, read as an eFWARE_UPDATE_TYPE, decides which
 * attribute list ClassAttributeEnumType returns and in what order. MapToAttributs gives the value
 * and wire type of each attribute for sending, and MapFromAttributs stores each received attribute
 * in the matching field. An outgoing image and its CRC are loaded with SetFirmwareUpgradeData
 * before sending; a received image is copied and checksummed when it arrives. The per-type enums
 * reuse the same numeric IDs, so both map methods switch on these shared IDs cast to UInt16.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Firmware-upgrade message whose set of attributes depends on the update type held in
    /// m_FirmwareUpdate; the base class drives the mapping through the overrides below.
    /// </summary>
    [Serializable]
    public class eDHSP_FirmwareUpgrade : eDHSP
    {
        #region Enums
        /// <summary>
        /// Attribute set for a clear-hub-buffer message: only the type byte and the transaction ID,
        /// with no image, CRC or version.
        /// </summary>
        public enum eClearHubBufferAttributes
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0
        };

        /// <summary>
        /// Same two IDs as eClearHubBufferAttributes; it serves the download-completed type, which
        /// likewise carries no image.
        /// </summary>
        public enum eDownloadCompetedAttributes
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0
        };

        /// <summary>
        /// Each of the per-type enums from here on holds five IDs: the shared type, CRC,
        /// transaction ID and data IDs, plus the one version ID of its own target.
        /// ClassAttributeEnumType uses these enums only to get an array of the right length.
        /// </summary>
        public enum eFirmwareUpgradeController
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
            OSGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION = 0x5F1,
            OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7
        };

        /// <summary>
        /// Used for both MHAL_FW_TYPE_LOCK_FIRMWARE and MHAL_FW_TYPE_LOCK660i_FIRMWARE, so both
        /// types send the same five attributes.
        /// </summary>
        public enum eFirmwareUpgradeLock
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
            OSGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION = 0x5F5,
            OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7
        };

        /// <summary>
        /// Used for both MHAL_FW_TYPE_LOCK_FIRMWARE_BOOT and MHAL_FW_TYPE_LOCK660i_FIRMWARE_BOOT.
        /// </summary>
        public enum eFirmwareUpgradeLockBoot
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
            OSGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION = 0x5F6,
            OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7
        };

        public enum eFirmwareUpgradeAVR
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
            OSGIP_FIRMWARE_UPGRADE_AVR_VERSION = 0x5F2,
            OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7
        };

        public enum eFirmwareUpgradeAVRBoot
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
            OSGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION = 0x5F3,
            OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7
        };

        public enum eFirmwareUpgradeEmber
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
            OSGIP_FIRMWARE_UPGRADE_EMBER_VERSION = 0x5F4,
            OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7
        };

        /// <summary>
        /// Union of every ID used by this message. Neither map method switches on the per-type
        /// enums; case labels such as the clear-hub TRANS_ID carry the same numbers as these.
        /// </summary>
        public enum eFirmwareUpgradeAttributes
        {
            OSGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
            OSGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION = 0x5F1,
            OSGIP_FIRMWARE_UPGRADE_AVR_VERSION = 0x5F2,
            OSGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION = 0x5F3,
            OSGIP_FIRMWARE_UPGRADE_EMBER_VERSION = 0x5F4,
            OSGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION = 0x5F5,
            OSGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION = 0x5F6,
            OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7
        };
        #endregion

        #region Membervariables
        private UInt16 m_DoorID;
        /// <summary>
        /// Holds an eFWARE_UPDATE_TYPE value as a raw byte; it selects the attribute list, and it
        /// is overwritten when a FIRMWARE_UPDATE attribute is received.
        /// </summary>
        private byte m_FirmwareUpdate;
        private UInt32 m_ControllerVersion;
        private UInt32 m_AVRVersion;
        private UInt32 m_AVRBootVersion;
        private UInt32 m_EmberVersion;
        private UInt32 m_LockFWVersion;
        private UInt32 m_LockBootVersion;
        /// <summary>
        /// Set from a received BLOB_CRC32 attribute, and also by SetFirmwareUpgradeData, which
        /// gives it the same value as m_BlobCRC32.
        /// </summary>
        private UInt32 m_CRC32;
        public bool bClearBufferCommand = false;
        /// <summary>
        /// The CRC that MapToAttributs sends as BLOB_CRC32; only SetFirmwareUpgradeData assigns it.
        /// </summary>
        public UInt32 m_BlobCRC32;

        /// <summary>
        /// CRC of m_LockFirmwareUpgradeData, recomputed whenever the image is received or handed
        /// out for sending.
        /// </summary>
        private UInt32 m_LockFirmwareUpgradeDataCRC32;

        /// <summary>
        /// Never null: the constructor sets an empty array, and every later assignment is a newly
        /// allocated array.
        /// </summary>
        private byte[] m_LockFirmwareUpgradeData;
        #endregion

        #region Override base Abstract methodes
        /// <summary>
        /// Returns the attribute IDs for the current update type, in the order the message lists
        /// them, or null when the type has no list.
        /// </summary>
        protected override System.Array ClassAttributeEnumType()
        {
            // Stays null for MHAL_FW_TYPE_LOCK_CONFIG_DATA and for any byte value that no case
            // matches, so callers get null rather than an empty array.
            System.Array Attributs = null;

            switch ((eFWARE_UPDATE_TYPE)m_FirmwareUpdate)
            {
                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_DOWNLOAD_COMPLETED:
                    eDownloadCompetedAttributes eDowloadComplited = eDownloadCompetedAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    // Enum.GetValues yields a new array sorted by numeric value, for example 0x5F0
                    // before 0xF000. It is used here only for its length and element type, because
                    // every slot is overwritten below.
                    Attributs = Enum.GetValues(eDowloadComplited.GetType());
                    // Each case writes exactly as many slots as its enum has members, so the
                    // numeric order is fully replaced; adding a member to one of these enums
                    // without adding a SetValue here would leave that slot in numeric order.
                    Attributs.SetValue(eDownloadCompetedAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eDownloadCompetedAttributes.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 1);
                    break;
                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_GATEWAY_ROUTER:
                    eFirmwareUpgradeController eControllerUpgrade = eFirmwareUpgradeController.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eControllerUpgrade.GetType());
                    // The resulting order is: type, blob CRC, transaction ID, version, image data.
                    // The lock, boot, AVR and Ember cases below repeat this order and swap only
                    // the version ID.
                    Attributs.SetValue(eFirmwareUpgradeController.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eFirmwareUpgradeController.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
                    Attributs.SetValue(eFirmwareUpgradeController.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
                    Attributs.SetValue(eFirmwareUpgradeController.OSGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION, 3);
                    Attributs.SetValue(eFirmwareUpgradeController.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
                    break;

                // Placing FIRMWARE_UPDATE first in every list puts the type byte, whose value
                // picks this list, ahead of the attributes that depend on it.
                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_LOCK_FIRMWARE:															// if the firmware have to be set
                    eFirmwareUpgradeLock eFirmwareUpgrade = eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eFirmwareUpgrade.GetType());
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION, 3);
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
                    break;

                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_LOCK_FIRMWARE_BOOT:
                    eFirmwareUpgradeLockBoot eFirmwareBootUpgrade = eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eFirmwareBootUpgrade.GetType());
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION, 3);
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
                    break;

                // Same list as the MHAL_FW_TYPE_LOCK_FIRMWARE case, built from the same enum.
                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_LOCK660i_FIRMWARE:															// if the firmware have to be set
                    eFirmwareUpgradeLock eFirmware660iUpgrade = eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eFirmware660iUpgrade.GetType());
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION, 3);
                    Attributs.SetValue(eFirmwareUpgradeLock.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
                    break;

                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_LOCK660i_FIRMWARE_BOOT:
                    eFirmwareUpgradeLockBoot eFirmware660iBootUpgrade = eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eFirmware660iBootUpgrade.GetType());
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION, 3);
                    Attributs.SetValue(eFirmwareUpgradeLockBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
                    break;

                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_RF_AVR:														// if the avr have to be set
                    eFirmwareUpgradeAVR eAVRUpgrade = eFirmwareUpgradeAVR.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eAVRUpgrade.GetType());
                    Attributs.SetValue(eFirmwareUpgradeAVR.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eFirmwareUpgradeAVR.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
                    Attributs.SetValue(eFirmwareUpgradeAVR.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
                    Attributs.SetValue(eFirmwareUpgradeAVR.OSGIP_FIRMWARE_UPGRADE_AVR_VERSION, 3);
                    Attributs.SetValue(eFirmwareUpgradeAVR.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
                    break;

                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_RF_AVR_BOOT:												// if the avrboot have to be set
                    eFirmwareUpgradeAVRBoot eAVRBootUpgrade = eFirmwareUpgradeAVRBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eAVRBootUpgrade.GetType());
                    Attributs.SetValue(eFirmwareUpgradeAVRBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eFirmwareUpgradeAVRBoot.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
                    Attributs.SetValue(eFirmwareUpgradeAVRBoot.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
                    Attributs.SetValue(eFirmwareUpgradeAVRBoot.OSGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION, 3);
                    Attributs.SetValue(eFirmwareUpgradeAVRBoot.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
                    break;

                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_RF_EMBER:														// if the ember have to be set
                    eFirmwareUpgradeEmber eEmberUpgrader = eFirmwareUpgradeEmber.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eEmberUpgrader.GetType());
                    Attributs.SetValue(eFirmwareUpgradeEmber.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eFirmwareUpgradeEmber.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
                    Attributs.SetValue(eFirmwareUpgradeEmber.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
                    Attributs.SetValue(eFirmwareUpgradeEmber.OSGIP_FIRMWARE_UPGRADE_EMBER_VERSION, 3);
                    Attributs.SetValue(eFirmwareUpgradeEmber.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
                    break;

                // No attributes are defined for this type, so the method returns null for it.
                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_LOCK_CONFIG_DATA:
                    break;

                // A two-item list, with the type first and then the transaction ID, the same as
                // for download completed.
                case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_CLEAR_HUB_BUFFER:
                    eClearHubBufferAttributes eClearCommand = eClearHubBufferAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
                    Attributs = Enum.GetValues(eClearCommand.GetType());
                    Attributs.SetValue(eClearHubBufferAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
                    Attributs.SetValue(eClearHubBufferAttributes.OSGIP_FIRMWARE_UPGRADE_TRANS_ID, 1);
                    break;
            }

            return Attributs;
        }
        #endregion

        #region Properties
        public UInt16 DoorID
        {
            get
            {
                return m_DoorID;
            }
            set
            {
                m_DoorID = value;
            }
        }

        /// <summary>
        /// Changing this value changes which attribute list ClassAttributeEnumType returns, so set
        /// it before the message is built.
        /// </summary>
        public byte FirmwareUpdate
        {
            get
            {
                return m_FirmwareUpdate;
            }
            set
            {
                m_FirmwareUpdate = value;
            }
        }

        public UInt32 ControllerVersion
        {
            get
            {
                return m_ControllerVersion;
            }
            set
            {
                m_ControllerVersion = value;
            }
        }

        public UInt32 AVRVersion
        {
            get
            {
                return m_AVRVersion;
            }
            set
            {
                m_AVRVersion = value;
            }
        }

        public UInt32 AVRBootVersion
        {
            get
            {
                return m_AVRBootVersion;
            }
            set
            {
                m_AVRBootVersion = value;
            }
        }

        public UInt32 EmberVersion
        {
            get
            {
                return m_EmberVersion;
            }
            set
            {
                m_EmberVersion = value;
            }
        }

        public UInt32 LockFWVersion
        {
            get
            {
                return m_LockFWVersion;
            }
            set
            {
                m_LockFWVersion = value;
            }
        }

        public UInt32 LockBootVersion
        {
            get
            {
                return m_LockBootVersion;
            }
            set
            {
                m_LockBootVersion = value;
            }
        }

        /// <summary>
        /// The same field that a received BLOB_CRC32 attribute fills; it is not the value
        /// MapToAttributs sends for BLOB_CRC32.
        /// </summary>
        public UInt32 CRC32
        {
            get
            {
                return m_CRC32;
            }
            set
            {
                m_CRC32 = value;
            }
        }

        /// <summary>
        /// Updated as a side effect of mapping FIRMWARE_DATA in either direction; setting it by
        /// hand lasts only until the next such mapping.
        /// </summary>
        public UInt32 LockFirmwareUpgradeDataCRC32
        {
            get
            {
                return m_LockFirmwareUpgradeDataCRC32;
            }
            set
            {
                m_LockFirmwareUpgradeDataCRC32 = value;
            }
        }

        /// <summary>
        /// Returns the internal array itself, so changes made by a caller alter the image that will
        /// be sent; use SetFirmwareUpgradeData to replace it.
        /// </summary>
        public byte[] LockFirmwareUpgradeData
        {
            get
            {
                return m_LockFirmwareUpgradeData;
            }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Init runs before the image array is set, then the array starts out empty so the data
        /// getter and FIRMWARE_DATA mapping never see null.
        /// </summary>
        public eDHSP_FirmwareUpgrade(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
            m_LockFirmwareUpgradeData = new byte[0];
        }
        #endregion

        #region Overrides
        /// <summary>
        /// Adds nothing to the base initialisation; it exists only as the override point.
        /// </summary>
        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Loads the image to send and sets both CRC fields from it. Returns the stored length, for
        /// example 1024 for a 1024-byte image, or 0 for null or empty input.
        /// </summary>
        public UInt32 SetFirmwareUpgradeData(byte[] fwData)
        {
            // Null and empty input are treated the same: an empty image with both CRCs cleared to
            // 0, so no stale image or checksum is left behind.
            if (fwData == null || fwData.Length == 0)
            {
                m_LockFirmwareUpgradeData = new byte[0];
                m_CRC32 = 0;
                m_BlobCRC32 = 0;
            }
            else
            {
                // The caller's bytes are copied, so later changes to fwData do not reach the
                // stored image.
                m_LockFirmwareUpgradeData = new byte[fwData.Length];
                Array.Copy(fwData, 0, m_LockFirmwareUpgradeData, 0, fwData.Length);
                // The CRC is seeded with 0 and run over the caller's array, whose contents match
                // the copy just made. The result goes into both the sent blob CRC and m_CRC32.
                m_BlobCRC32 = eDHSP.CRCFirmware32.computeCRC32(0, ref fwData);
                m_CRC32 = m_BlobCRC32;
            }

            return (UInt32)m_LockFirmwareUpgradeData.Length;
        }

        /// <summary>
        /// Decodes one received attribute into its field. It returns false only when an exception
        /// is thrown, for example on a cast or decode failure, which is also logged.
        /// </summary>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            // Starts true, so the FIRMWARE_UPDATE case, which never sets it, and any unknown ID
            // both count as success.
            bool bMapOK = true;
            try
            {
                switch (ID)
                {
                    // Matched through the clear-hub enum, but the number is the same as the
                    // TRANS_ID of every other enum, so this case serves all update types.
                    case ((UInt16)(eDHSP_FirmwareUpgrade.eClearHubBufferAttributes.OSGIP_FIRMWARE_UPGRADE_TRANS_ID)):
                        {
                            byte[] bData = (byte[])oData;
                            object oDeSerData = TransactionID;
                            // The current TransactionID serves as a template: its marshalled size
                            // decides how many bytes are read, and its type decides how they are
                            // decoded, before the result is converted to UInt32.
                            DeSerialize(ref bData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oDeSerData);
                            TransactionID = System.Convert.ToUInt32(oDeSerData);
                            bMapOK = true;
                        }
                        break;

                    // Decoded with the same TransactionID template as the case above; the result
                    // is stored in m_CRC32, not in m_BlobCRC32.
                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32)):
                        {
                            byte[] bData = (byte[])oData;
                            object oDeSerData = TransactionID;
                            DeSerialize(ref bData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oDeSerData);
                            m_CRC32 = System.Convert.ToUInt32(oDeSerData);
                            bMapOK = true;
                        }
                        break;

                    // A null oData throws here on Length and ends in the catch block, so the
                    // mapping fails instead of leaving a null image.
                    case ((UInt16)(eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA)):
                        {
                            byte[] firmwareData = (byte[])oData;
                            // A new array is allocated and filled, so the stored image does not
                            // share the buffer that the base class passed in.
                            m_LockFirmwareUpgradeData = new byte[firmwareData.Length];
                            firmwareData.CopyTo(m_LockFirmwareUpgradeData, 0);
                            // Stores the CRC of the received bytes, seeded with 0, where it can be
                            // compared with m_CRC32 from the BLOB_CRC32 attribute.
                            m_LockFirmwareUpgradeDataCRC32 = CRCFirmware32.computeCRC32(0, ref m_LockFirmwareUpgradeData);
                            bMapOK = true;
                        }
                        break;

                    // Reads a single byte, the marshalled size of byte, and replaces
                    // m_FirmwareUpdate, which changes the list that ClassAttributeEnumType returns
                    // from then on.
                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE)):
                        {
                            byte[] eData = (byte[])oData;
                            byte iDummyType = 0;
                            object oDeSerData = iDummyType;
                            DeSerialize(ref eData, Marshal.SizeOf(iDummyType), iDummyType.GetType(), ref oDeSerData);
                            m_FirmwareUpdate = System.Convert.ToByte(oDeSerData);
                        }
                        break;

                    // This and the version cases below each read four bytes, the marshalled size
                    // of UInt32, into their own version field.
                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION)):
                        {
                            byte[] bData = (byte[])oData;
                            UInt32 iCheckVersion = 0;
                            object oDeSerData = iCheckVersion;
                            DeSerialize(ref bData, Marshal.SizeOf(iCheckVersion), iCheckVersion.GetType(), ref oDeSerData);
                            m_ControllerVersion = System.Convert.ToUInt32(oDeSerData);
                            bMapOK = true;
                        }
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_AVR_VERSION)):
                        {
                            byte[] bData = (byte[])oData;
                            UInt32 iCheckVersion = 0;
                            object oDeSerData = iCheckVersion;
                            DeSerialize(ref bData, Marshal.SizeOf(iCheckVersion), iCheckVersion.GetType(), ref oDeSerData);
                            m_AVRVersion = System.Convert.ToUInt32(oDeSerData);
                            bMapOK = true;
                        }
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION)):
                        {
                            byte[] bData = (byte[])oData;
                            UInt32 iCheckVersion = 0;
                            object oDeSerData = iCheckVersion;
                            DeSerialize(ref bData, Marshal.SizeOf(iCheckVersion), iCheckVersion.GetType(), ref oDeSerData);
                            m_AVRBootVersion = System.Convert.ToUInt32(oDeSerData);
                            bMapOK = true;
                        }
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_EMBER_VERSION)):
                        {
                            byte[] bData = (byte[])oData;
                            UInt32 iCheckVersion = 0;
                            object oDeSerData = iCheckVersion;
                            DeSerialize(ref bData, Marshal.SizeOf(iCheckVersion), iCheckVersion.GetType(), ref oDeSerData);
                            m_EmberVersion = System.Convert.ToUInt32(oDeSerData);
                            bMapOK = true;
                        }
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION)):
                        {
                            byte[] bData = (byte[])oData;
                            UInt32 iCheckVersion = 0;
                            object oDeSerData = iCheckVersion;
                            DeSerialize(ref bData, Marshal.SizeOf(iCheckVersion), iCheckVersion.GetType(), ref oDeSerData);
                            m_LockFWVersion = System.Convert.ToUInt32(oDeSerData);
                            bMapOK = true;
                        }
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION)):
                        {
                            byte[] bData = (byte[])oData;
                            UInt32 iCheckVersion = 0;
                            object oDeSerData = iCheckVersion;
                            DeSerialize(ref bData, Marshal.SizeOf(iCheckVersion), iCheckVersion.GetType(), ref oDeSerData);
                            m_LockBootVersion = System.Convert.ToUInt32(oDeSerData);
                            bMapOK = true;
                        }
                        break;

                    // IDs not handled here are ignored and reported as mapped.
                    default:
                        bMapOK = true;
                        break;
                }

            }
            catch (Exception e)
            {
                // Fields assigned before the exception keep their new values; only the result is
                // changed to false.
                bMapOK = false;
                m_EventLog.LogError("eDHSP_FirmwareUpgrade:MapFromAttributs failed: ", e);
            }

            return bMapOK;
        }

        /// <summary>
        /// Supplies the value and wire type of one attribute for sending. Unlike MapFromAttributs,
        /// an ID not listed here returns false.
        /// </summary>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            // Starts false, so the default case reports the ID as not mapped.
            bool bMapOK = false;
            try
            {
                switch (ID)
                {
                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_TRANS_ID)):
                        // Sent as a 32-bit unsigned value whatever TransactionID's declared type
                        // is.
                        oData = TransactionID;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA)):
                        // The stored array itself is handed out, not a copy, so it goes out as it
                        // stands when this runs.
                        oData = m_LockFirmwareUpgradeData;
                        AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        // The CRC is recomputed from the image being sent, so the field matches
                        // the outgoing bytes even if the array was changed through the getter.
                        m_LockFirmwareUpgradeDataCRC32 = CRCFirmware32.computeCRC32(0, ref m_LockFirmwareUpgradeData);
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE)):
                        oData = m_FirmwareUpdate;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION)):
                        oData = m_ControllerVersion;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_AVR_VERSION)):
                        oData = m_AVRVersion;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION)):
                        oData = m_AVRBootVersion;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_EMBER_VERSION)):
                        oData = m_EmberVersion;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_BLOB_CRC32)):
                        // Sends the value set by SetFirmwareUpgradeData; it is 0 after an empty
                        // load or if that method was never called.
                        oData = m_BlobCRC32;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION)):
                        oData = m_LockFWVersion;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    case ((UInt16)(eDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.OSGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION)):
                        oData = m_LockBootVersion;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapOK = true;
                        break;

                    // Unknown IDs leave oData and AType untouched and return false.
                    default:
                        break;
                }

            }
            catch (Exception e)
            {
                bMapOK = false;
                m_EventLog.LogError("eDHSP_FirmwareUpgrade:MapToAttributs failed: ", e);
            }

            // False either for an unknown ID or after a logged exception.
            return bMapOK;
        }

        /// <summary>
        /// Reports a count of one item to the base class, whatever the update type.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return 1;
        }
        #endregion
    }
}
