/*
 * Carries a firmware-upgrade message and converts its fields to and from numbered attributes. The
 * firmware type byte in m_FirmwareUpdate can be set through the FirmwareUpdate property or by
 * decoding its attribute. Through ClassAttributeEnumType, that byte decides which attribute IDs
 * belong to the message and in what order. MapToAttributs reads fields out as typed values, and
 * MapFromAttributs decodes byte arrays back into the same fields, both keyed by the IDs of
 * eFirmwareUpgradeAttributes. SetFirmwareUpgradeData loads an image blob and stores its CRC32 in
 * one step, while decoding receives the blob and the CRC as two separate attributes.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
  {
  /// <summary>
  /// The type byte must hold a supported firmware type before ClassAttributeEnumType runs, or that
  /// method throws.
  /// </summary>
  [Serializable]
  public class XDHSP_FirmwareUpgrade : XDHSP
    {
    #region Enums & Consts

    /// <summary>
    /// Each nested enum lists the attribute IDs that one firmware type carries. A given ID has the
    /// same number in every enum, which is what lets the map methods cast any of them to
    /// eFirmwareUpgradeAttributes.
    /// </summary>
    public enum eClearHubBufferAttributes
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      };

    public enum eDownloadCompetedAttributes
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      };


    /// <summary>
    /// Superset of every ID used by this class; MapFromAttributs and MapToAttributs switch on this
    /// type only.
    /// </summary>
    public enum eFirmwareUpgradeAttributes
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      ESGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION = 0x5F1,
      ESGIP_FIRMWARE_UPGRADE_AVR_VERSION = 0x5F2,
      ESGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION = 0x5F3,
      ESGIP_FIRMWARE_UPGRADE_EMBER_VERSION = 0x5F4,
      ESGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION = 0x5F5,
      ESGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION = 0x5F6,
      ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7,
      };


    public enum eFirmwareUpgradeController
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      ESGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION = 0x5F1,
      ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7,
      };

    public enum eFirmwareUpgradeLock
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      ESGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION = 0x5F5,
      ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7,
      };

    public enum eFirmwareUpgradeLockBoot
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      ESGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION = 0x5F6,
      ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7,
      };

    public enum eFirmwareUpgradeAVR
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      ESGIP_FIRMWARE_UPGRADE_AVR_VERSION = 0x5F2,
      ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7,
      };

    public enum eFirmwareUpgradeAVRBoot
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      ESGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION = 0x5F3,
      ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7,
      };

    public enum eFirmwareUpgradeEmber
      {
      ESGIP_FIRMWARE_UPGRADE_TRANS_ID = 0xF000,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE = 0x5F0,
      ESGIP_FIRMWARE_UPGRADE_EMBER_VERSION = 0x5F4,
      ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32 = 0xF001,
      ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x5F7,
      };

    #endregion

    #region NonSerialized Data Members

#pragma warning disable 0169, 0414

    /// <summary>
    /// Exposed through DoorID but neither map method reads or writes it, so it does not travel as
    /// an attribute here.
    /// </summary>
    ushort m_DoorID;
    /// <summary>
    /// Firmware type code: cast to eFWARE_UPDATE_TYPE to choose the attribute set, and sent as a
    /// one-byte ZCL_INT8U attribute.
    /// </summary>
    byte m_FirmwareUpdate;
    /// <summary>
    /// Every version field is a 4-byte unsigned value with its own attribute ID, and each appears
    /// only in the set whose firmware type matches it.
    /// </summary>
    uint m_ControllerVersion;
    uint m_AVRVersion;
    uint m_AVRBootVersion;
    uint m_EmberVersion;
    uint m_LockFWVersion;
    uint m_LockBootVersion;

    public bool bClearBufferCommand = false;
    /// <summary>
    /// Checksum of the blob, set from local data by SetFirmwareUpgradeData or decoded from the
    /// BLOB_CRC32 attribute; it stays 0 until one of those runs.
    /// </summary>
    public uint m_BlobCRC32;

    #endregion Non-Serialized Data Members

    #region Serialized Data Members

    /// <summary>
    /// Firmware image bytes; the constructor puts a one-byte placeholder here so the field is not
    /// null before real data is loaded.
    /// </summary>
    byte[] m_LockFirmwareUpgradeData;

#pragma warning restore 0169, 0414

    #endregion Serialized Data Members

    #region ClassAttributesXmlMapping

    /// <summary>
    /// Returns the attribute IDs for the current firmware type in a fixed order. Enum.GetValues
    /// gives an array as long as the chosen enum, sorted by value. Each case then overwrites every
    /// slot with SetValue to impose its own order; for the gateway-router set, the sorted 0x5F0,
    /// 0x5F1, 0x5F7, 0xF000, 0xF001 becomes 0x5F0, 0xF001, 0xF000, 0x5F1, 0x5F7. Adding a member to
    /// one of these enums lengthens the array, so a matching SetValue is needed or that slot keeps
    /// its sorted value.
    /// </summary>
    protected override Array ClassAttributeEnumType()
      {

      Array oAttDefines = null;

      // Reads the type byte as it is at call time, so the property or the decoded FIRMWARE_UPDATE
      // attribute must have set it first.
      eFWARE_UPDATE_TYPE eType = (eFWARE_UPDATE_TYPE)this.m_FirmwareUpdate;

      switch (eType)
        {
        // This set and the download-completed one below carry only the type byte and the
        // transaction ID, with no blob, CRC or version.
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_CLEAR_HUB_BUFFER:
          {
          XDHSP_FirmwareUpgrade.eClearHubBufferAttributes Obj = XDHSP_FirmwareUpgrade.eClearHubBufferAttributes.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
          oAttDefines = Enum.GetValues(Obj.GetType());
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eClearHubBufferAttributes.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eClearHubBufferAttributes.ESGIP_FIRMWARE_UPGRADE_TRANS_ID, 1);
          break;
          }
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_DOWNLOAD_COMPLETED:
          {
          XDHSP_FirmwareUpgrade.eDownloadCompetedAttributes Obj = XDHSP_FirmwareUpgrade.eDownloadCompetedAttributes.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
          oAttDefines = Enum.GetValues(Obj.GetType());
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eDownloadCompetedAttributes.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eDownloadCompetedAttributes.ESGIP_FIRMWARE_UPGRADE_TRANS_ID, 1);
          break;
          }
        // The image-carrying types share one order: type byte, CRC32, transaction ID, one version
        // field, then the blob. Only the version attribute in slot 3 changes between cases.
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_GATEWAY_ROUTER:
          {
          XDHSP_FirmwareUpgrade.eFirmwareUpgradeController Obj = XDHSP_FirmwareUpgrade.eFirmwareUpgradeController.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
          oAttDefines = Enum.GetValues(Obj.GetType());
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeController.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeController.ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeController.ESGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeController.ESGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION, 3);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeController.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
          break;
          }
        // Both type codes here use the lock set, so both send LOCK_FW_VERSION in slot 3.
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_LOCK_FIRMWARE:
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_LOCK660i_FIRMWARE_BOOT:
          {
          XDHSP_FirmwareUpgrade.eFirmwareUpgradeLock Obj = XDHSP_FirmwareUpgrade.eFirmwareUpgradeLock.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
          oAttDefines = Enum.GetValues(Obj.GetType());
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLock.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLock.ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLock.ESGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLock.ESGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION, 3);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLock.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
          break;
          }
        // Both type codes here use the lock-boot set and send LOCK_BOOT_VERSION in slot 3.
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_LOCK_FIRMWARE_BOOT:
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_7100_LOCK_FIRMWARE_BOOT:
          {
          XDHSP_FirmwareUpgrade.eFirmwareUpgradeLockBoot Obj = XDHSP_FirmwareUpgrade.eFirmwareUpgradeLockBoot.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
          oAttDefines = Enum.GetValues(Obj.GetType());
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLockBoot.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLockBoot.ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLockBoot.ESGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLockBoot.ESGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION, 3);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeLockBoot.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
          break;
          }
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_RF_AVR:
          {
          XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVR Obj = XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVR.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
          oAttDefines = Enum.GetValues(Obj.GetType());
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVR.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVR.ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVR.ESGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVR.ESGIP_FIRMWARE_UPGRADE_AVR_VERSION, 3);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVR.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
          break;
          }
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_RF_AVR_BOOT:
          {
          XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVRBoot Obj = XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVRBoot.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
          oAttDefines = Enum.GetValues(Obj.GetType());
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVRBoot.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVRBoot.ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVRBoot.ESGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVRBoot.ESGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION, 3);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeAVRBoot.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
          break;
          }
        case eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_RF_EMBER:
          {
          XDHSP_FirmwareUpgrade.eFirmwareUpgradeEmber Obj = XDHSP_FirmwareUpgrade.eFirmwareUpgradeEmber.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE;
          oAttDefines = Enum.GetValues(Obj.GetType());
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeEmber.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE, 0);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeEmber.ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32, 1);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeEmber.ESGIP_FIRMWARE_UPGRADE_TRANS_ID, 2);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeEmber.ESGIP_FIRMWARE_UPGRADE_EMBER_VERSION, 3);
          oAttDefines.SetValue(XDHSP_FirmwareUpgrade.eFirmwareUpgradeEmber.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA, 4);
          break;
          }
        // Any type code without a case throws NotImplementedException rather than returning null.
        default:
          throw new NotImplementedException("XDHSP_FirmwareUpgrade.ClassAttributeEnumType");
        }

      return oAttDefines;
      }

    #endregion

    #region Properties

    public ushort DoorID
      {
      get { return (m_DoorID); }
      set { m_DoorID = value; }
      }

    /// <summary>
    /// Setting this switches the attribute set that ClassAttributeEnumType returns. The value is
    /// not checked here, so an unsupported code only fails when that method runs.
    /// </summary>
    public byte FirmwareUpdate
      {
      get
        {
        return m_FirmwareUpdate;
        }
      set { m_FirmwareUpdate = value; }
      }

    public uint ControllerVersion
      {
      get
        {
        return m_ControllerVersion;
        }
      set { m_ControllerVersion = value; }
      }

    public uint AVRVersion
      {
      get
        {
        return m_AVRVersion;
        }
      set { m_AVRVersion = value; }
      }

    public uint AVRBootVersion
      {
      get
        {
        return m_AVRBootVersion;
        }
      set { m_AVRBootVersion = value; }
      }

    public uint EmberVersion
      {
      get
        {
        return m_EmberVersion;
        }
      set { m_EmberVersion = value; }
      }

    public uint LockFWVersion
      {
      get
        {
        return m_LockFWVersion;
        }
      set { m_LockFWVersion = value; }
      }

    public uint LockBootVersion
      {
      get
        {
        return m_LockBootVersion;
        }
      set { m_LockBootVersion = value; }
      }

    #endregion

    #region Constructors

    /// <summary>
    /// Runs Init, which here only calls the base Init, then installs the one-byte placeholder blob.
    /// m_BlobCRC32 is not computed for the placeholder and stays 0.
    /// </summary>
    public XDHSP_FirmwareUpgrade(eMessageClass eMessageID)
      : base(eMessageID)
      {
      this.Init();

      m_LockFirmwareUpgradeData = new byte[] { 0x00 };
      }

    #endregion Constructors


    #region Mapping Attributes

    protected override void Init()
      {
      base.Init();
      }


    /// <summary>
    /// Copies the caller's image, so later changes to their array do not alter the message. It then
    /// computes the CRC32 with seed 0 through CRCFirmware32 and returns the byte count; for
    /// example, a 2048-byte image returns 2048. A null argument returns 0 and leaves the previous
    /// blob and CRC unchanged. An empty array also returns 0 but replaces the blob with an empty
    /// one, so the return value alone can't tell these two apart.
    /// </summary>
    public uint SetFirmwareUpgradeData(byte[] LockFirmwareUpgradeData)
      {
      if (LockFirmwareUpgradeData != null)
        {
        m_LockFirmwareUpgradeData = new byte[LockFirmwareUpgradeData.Length];
        Array.Copy(LockFirmwareUpgradeData, 0, m_LockFirmwareUpgradeData, 0, LockFirmwareUpgradeData.Length);
        // The CRC is computed over the caller's array passed by ref, which at this point has the
        // same contents as the copy.
        m_BlobCRC32 = CRCFirmware32.computeCRC32(0, ref LockFirmwareUpgradeData);
        return ((uint)LockFirmwareUpgradeData.Length);
        }
      return (0);
      }

    /// <summary>
    /// Decodes one received attribute into its field. oData must be a byte array; any other object
    /// makes the cast throw, which the catch logs and turns into false. result starts true, so an
    /// ID that matches no case returns true without changing anything. iIndex is not used.
    /// </summary>
    protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
      {
      bool result = true;
      
      try
        {

        // The transaction ID is handled before the switch. DeSerialize reads as many bytes as
        // Marshal.SizeOf gives for the TransactionID type into a boxed value, and Convert.ToUInt32
        // stores it back.
        if (ID == (ushort)XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_TRANS_ID)
          {
          byte[] bt = (byte[])oData;
          object tout = this.TransactionID;
          DeSerialize(ref bt, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref tout);
          this.TransactionID = Convert.ToUInt32(tout);
          result = true;
          }
        else
          {
          // Casting to the superset enum works for IDs from any of the per-type enums, because
          // they share numbers.
          XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes EnumAttr = (XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes)ID;
          switch (EnumAttr)
            {

            #region eAttributeID.ESGIP_MESSAGE_TRANS_ID_ATTR_ID case

            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_TRANS_ID:
              {
              byte[] bt = (byte[])oData;
              object tout = this.TransactionID;
              DeSerialize(ref bt, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref tout);
              this.TransactionID = Convert.ToUInt32(tout);
              result = true;
              break;
              }

            #endregion

            #region eMessageClass.ePDT_ControllerLowFwDwLd case

            // The blob is copied into a fresh array of the received length. The CRC is not
            // recomputed here; m_BlobCRC32 comes only from its own attribute.
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA:
              {
              byte[] bt = (byte[])oData;
              this.m_LockFirmwareUpgradeData = new byte[bt.Length];
              bt.CopyTo(this.m_LockFirmwareUpgradeData, 0);
              result = true;
              break;
              }
            // One byte, the size of a byte, is read for the type code; result is already true from
            // its start value. Decoding this attribute changes which set ClassAttributeEnumType
            // returns afterwards.
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE:
              {
              byte[] bt = (byte[])oData;
              byte ByteOut = 0;
              object tout = ByteOut;
              DeSerialize(ref bt, Marshal.SizeOf(ByteOut), ByteOut.GetType(), ref tout);
              this.m_FirmwareUpdate = Convert.ToByte(tout);
              break;
              }
            // Every version case follows this pattern: it reads 4 bytes, the size of UInt32, and
            // stores the converted value in the matching field.
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION:
              {
              byte[] bt = (byte[])oData;
              UInt32 ByteOut = 0;
              object tout = ByteOut;
              DeSerialize(ref bt, Marshal.SizeOf(ByteOut), ByteOut.GetType(), ref tout);
              this.m_ControllerVersion = Convert.ToUInt32(tout);
              break;
              }
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_AVR_VERSION:
              {
              byte[] bt = (byte[])oData;
              UInt32 ByteOut = 0;
              object tout = ByteOut;
              DeSerialize(ref bt, Marshal.SizeOf(ByteOut), ByteOut.GetType(), ref tout);
              this.m_AVRVersion = Convert.ToUInt32(tout);
              break;
              }
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION:
              {
              byte[] bt = (byte[])oData;
              UInt32 ByteOut = 0;
              object tout = ByteOut;
              DeSerialize(ref bt, Marshal.SizeOf(ByteOut), ByteOut.GetType(), ref tout);
              this.m_AVRBootVersion = Convert.ToUInt32(tout);
              break;
              }
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_EMBER_VERSION:
              {
              byte[] bt = (byte[])oData;
              UInt32 ByteOut = 0;
              object tout = ByteOut;
              DeSerialize(ref bt, Marshal.SizeOf(ByteOut), ByteOut.GetType(), ref tout);
              this.m_EmberVersion = Convert.ToUInt32(tout);
              break;
              }
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION:
              {
              byte[] bt = (byte[])oData;
              UInt32 ByteOut = 0;
              object tout = ByteOut;
              DeSerialize(ref bt, Marshal.SizeOf(ByteOut), ByteOut.GetType(), ref tout);
              this.m_LockFWVersion = Convert.ToUInt32(tout);
              break;
              }
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION:
              {
              byte[] bt = (byte[])oData;
              UInt32 ByteOut = 0;
              object tout = ByteOut;
              DeSerialize(ref bt, Marshal.SizeOf(ByteOut), ByteOut.GetType(), ref tout);
              this.m_LockBootVersion = Convert.ToUInt32(tout);
              break;
              }
            // A received CRC overwrites any value from SetFirmwareUpgradeData; nothing here
            // compares it against the stored blob.
            case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32:
              {
              byte[] bt = (byte[])oData;
              object tout = this.m_BlobCRC32;
              DeSerialize(ref bt, Marshal.SizeOf(this.m_BlobCRC32), this.m_BlobCRC32.GetType(), ref tout);
              this.m_BlobCRC32 = Convert.ToUInt32(tout);
              result = true;
              break;
              }

            #endregion

            }
          }
        }
      catch (Exception ex)
        {
        // Any exception, such as a failed cast or a DeSerialize error, is logged through the
        // shared event log and reported as false to the caller.
        result = false;
        XDHSP.m_EventLog.LogError("XDHSP_FirmwareUpgrade:MapFromAttributs failed: ", ex);
        }

      return (result);
      }

    /// <summary>
    /// Fills oData with one field's value and AType with its wire type: uint fields as ZCL_INT32U,
    /// the type byte as ZCL_INT8U and the blob as EPLEX_CUSTOM_BLOB. result starts false, so an ID
    /// with no case returns false and leaves oData and AType as the caller passed them. iIndex is
    /// not used.
    /// </summary>
    protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
      {
      bool result = false;

      try
        {

        XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes EnumAttr = (XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes)ID;
        switch (EnumAttr)
          {

          #region eAttributeID.ESGIP_MESSAGE_TRANS_ID_ATTR_ID case

          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_TRANS_ID:
            oData = this.TransactionID;
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            result = true;
            break;

          #endregion

          #region eMessageClass.ePDT_ControllerLowFwDwLd case

          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA:
            // Hands out the stored array itself, not a copy, so a caller that changes the contents
            // of oData changes the message's blob.
            oData = m_LockFirmwareUpgradeData;
            AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
            result = true;
            break;
          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_FIRMWARE_UPDATE:
            // Boxed as a byte, matching the 8-bit attribute type; the uint fields below box as
            // 4-byte values.
            oData = this.m_FirmwareUpdate;
            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
            result = true;
            break;
          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_CONTROLLER_VERSION:
            oData = this.m_ControllerVersion;
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            result = true;
            break;
          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_AVR_VERSION:
            oData = this.m_AVRVersion;
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            result = true;
            break;
          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_AVR_BOOT_VERSION:
            oData = this.m_AVRBootVersion;
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            result = true;
            break;
          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_EMBER_VERSION:
            oData = this.m_EmberVersion;
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            result = true;
            break;
          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_LOCK_FW_VERSION:
            oData = this.m_LockFWVersion;
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            result = true;
            break;
          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_LOCK_BOOT_VERSION:
            oData = this.m_LockBootVersion;
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            result = true;
            break;
          case XDHSP_FirmwareUpgrade.eFirmwareUpgradeAttributes.ESGIP_FIRMWARE_UPGRADE_BLOB_CRC32:
            oData = this.m_BlobCRC32;
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            result = true;
            break;

          #endregion

          }

        }
      catch (Exception ex)
        {
        result = false;
        XDHSP.m_EventLog.LogError("XDHSP_FirmwareUpgrade:MapToAttributs failed: ", ex);
        }
      return (result);
      }

    /// <summary>
    /// Reports one item regardless of firmware type or blob size.
    /// </summary>
    protected override int GetMessageItemCT()

            {
      return (1);
      }
    #endregion 

    }
  }
