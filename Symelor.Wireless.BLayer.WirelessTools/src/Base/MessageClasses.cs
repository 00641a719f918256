using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Legacy gateway configuration: the addresses and the server the gateway connects to. The
    /// attribute IDs are those of the multi-segment gateway configuration where the meaning is
    /// the same.
    /// </summary>
    [Serializable]
    public class XDHSP_GatewayConfiguration : XDHSP
    {
        public enum eGatewayConfigurationAttributes
        {
            ESGIP_CONFIG_SERVER_NAME = 0x0100,
            ESGIP_CONFIG_SERVER_IP = 0x0101,
            ESGIP_CONFIG_SERVER_PORT = 0x0102,
            ESGIP_CONFIG_GATEWAY_IP = 0x0103,
            ESGIP_CONFIG_DEFAULT_GATEWAY_IP = 0x0104,
            ESGIP_CONFIG_SUBNET_MASK = 0x0105,
            ESGIP_CONFIG_CHANNEL_MASK = 0x010A,
            ESGIP_CONFIG_STATUS_REPORT_INTERVAL = 0x010D,
            ESGIP_CONFIG_RSSI_REPORT_INTERVAL = 0x010E,
            ESGIP_CONFIG_GATEWAY_ID = 0x0114,
            ESGIP_CONFIG_COMM_MODE_IP = 0x011A
        }

        public ushort CfgGatewayID { get; set; }
        public bool CommModeIP { get; set; }
        public uint GatewayIP { get; set; }
        public uint DefaultGatewayIP { get; set; }
        public uint SubnetMaskIP { get; set; }
        public uint ServerIP { get; set; }
        public string ServerName { get; set; } = string.Empty;
        public uint ServerPort { get; set; }
        public uint ZigbeeChannelMask { get; set; }
        public byte StatusReportInterval { get; set; }
        public byte RSSIReportInterval { get; set; }

        public XDHSP_GatewayConfiguration(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        protected override Array ClassAttributeEnumType()
        {
            return Enum.GetValues(typeof(eGatewayConfigurationAttributes));
        }

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            byte[] b = oData as byte[];
            if (b == null)
                return ID == (ushort)eGlobalAttributes.ESGIP_MSG_EOS;
            switch ((eGatewayConfigurationAttributes)ID)
            {
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_NAME: ServerName = System.Text.Encoding.ASCII.GetString(b); break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_IP: ServerIP = ReadUInt(b); break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_PORT: ServerPort = ReadUInt(b); break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_GATEWAY_IP: GatewayIP = ReadUInt(b); break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_DEFAULT_GATEWAY_IP: DefaultGatewayIP = ReadUInt(b); break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_SUBNET_MASK: SubnetMaskIP = ReadUInt(b); break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_CHANNEL_MASK: ZigbeeChannelMask = ReadUInt(b); break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_STATUS_REPORT_INTERVAL: StatusReportInterval = b[0]; break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_RSSI_REPORT_INTERVAL: RSSIReportInterval = b[0]; break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_GATEWAY_ID: CfgGatewayID = (ushort)ReadUInt(b); break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_COMM_MODE_IP: CommModeIP = b[0] != 0; break;
                default: return ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID;
            }
            return true;
        }

        private static uint ReadUInt(byte[] b)
        {
            object o = 0u;
            DeSerialize(ref b, Marshal.SizeOf(typeof(uint)), typeof(uint), ref o);
            return (uint)o;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
            switch ((eGatewayConfigurationAttributes)ID)
            {
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_NAME:
                    AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                    oData = ServerName;
                    break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_IP: oData = ServerIP; break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_PORT: oData = ServerPort; break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_GATEWAY_IP: oData = GatewayIP; break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_DEFAULT_GATEWAY_IP: oData = DefaultGatewayIP; break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_SUBNET_MASK: oData = SubnetMaskIP; break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_CHANNEL_MASK: oData = ZigbeeChannelMask; break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_STATUS_REPORT_INTERVAL:
                    AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                    oData = StatusReportInterval;
                    break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_RSSI_REPORT_INTERVAL:
                    AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                    oData = RSSIReportInterval;
                    break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_GATEWAY_ID:
                    AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                    oData = CfgGatewayID;
                    break;
                case eGatewayConfigurationAttributes.ESGIP_CONFIG_COMM_MODE_IP:
                    AType = eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE;
                    oData = CommModeIP;
                    break;
                default:
                    return false;
            }
            return true;
        }
    }

    /// <summary>
    /// Multi-segment gateway control: the commands selected by a bit mask.
    /// </summary>
    [Serializable]
    public class uDHSP_GatewayControl : uDHSP
    {
        [Flags]
        public enum eCommandTypeMasks : uint
        {
            GS_COMMAND_MASK_NONE = 0,
            GS_COMMAND_MASK_REQ_STS = 0x00000001
        }

        public enum eGatewayControlAttributes
        {
            ESGIP_GATEWAY_CONTROL_COMMAND = 0x0200
        }

        public eCommandTypeMasks SelectedCommand { get; set; }

        public uDHSP_GatewayControl(eMultiSegmentMessageClass eMessageID, eWirelessTechnology eWTech)
            : base(eMessageID, eWTech)
        {
            Init(eWTech);
        }

        protected override Array ClassAttributeEnumType()
        {
            return Enum.GetValues(typeof(eGatewayControlAttributes));
        }

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            if (ID != (ushort)eGatewayControlAttributes.ESGIP_GATEWAY_CONTROL_COMMAND)
                return ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID || ID == (ushort)eGlobalAttributes.ESGIP_MSG_EOS;
            byte[] b = (byte[])oData;
            object o = 0u;
            DeSerialize(ref b, Marshal.SizeOf(typeof(uint)), typeof(uint), ref o);
            SelectedCommand = (eCommandTypeMasks)(uint)o;
            return true;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            if (ID != (ushort)eGatewayControlAttributes.ESGIP_GATEWAY_CONTROL_COMMAND)
                return false;
            AType = eAttributeTypes.ZCL_BITMAP32_ATTRIBUTE_TYPE;
            oData = (uint)SelectedCommand;
            return true;
        }
    }

    /// <summary>
    /// Legacy status request: asks the gateway for the parameters selected by a bit mask.
    /// </summary>
    [Serializable]
    public class XDHSP_StatusRequest : XDHSP
    {
        [Flags]
        public enum eStatusRequestAttributes : uint
        {
            R_PARAM_NONE = 0,
            R_PARAM_ZIGBEE_CHANNEL = 0x00000001,
            R_PARAM_EXTENDED_PAN_ID = 0x00000002,
            R_PARAM_STS_REPORT_INTERVAL = 0x00000004
        }

        public enum eStatusRequestMessageAttributes
        {
            ESGIP_STATUS_REQUEST_SELECTION = 0x0300
        }

        public eStatusRequestAttributes SelectedRequest { get; set; }

        public XDHSP_StatusRequest(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        protected override Array ClassAttributeEnumType()
        {
            return Enum.GetValues(typeof(eStatusRequestMessageAttributes));
        }

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            if (ID != (ushort)eStatusRequestMessageAttributes.ESGIP_STATUS_REQUEST_SELECTION)
                return ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID || ID == (ushort)eGlobalAttributes.ESGIP_MSG_EOS;
            byte[] b = (byte[])oData;
            object o = 0u;
            DeSerialize(ref b, Marshal.SizeOf(typeof(uint)), typeof(uint), ref o);
            SelectedRequest = (eStatusRequestAttributes)(uint)o;
            return true;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            if (ID != (ushort)eStatusRequestMessageAttributes.ESGIP_STATUS_REQUEST_SELECTION)
                return false;
            AType = eAttributeTypes.ZCL_BITMAP32_ATTRIBUTE_TYPE;
            oData = (uint)SelectedRequest;
            return true;
        }
    }
}
