/*
 * Carries a free-text report from an end device as a long character string. MapFromAttributs
 * decodes the received bytes as UTF-8 and changes the line-break order. MapToAttributs adds a zero
 * terminator to the stored text when needed and encodes it back to UTF-8.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class eDHSP_TestReport : eDHSP
    {
        /// <summary>
        /// Empty by default; a null value set through Report makes MapToAttributs throw on Length,
        /// and that call returns false.
        /// </summary>
        private string attributeReport = "";

        public enum eTestReportAttributes
        {
            /// <summary>
            /// The only attribute ID, so ClassAttributeEnumType returns a single value.
            /// </summary>
            OSGIP_TEST_REPORT_REPORT	= 0x3200, /* Long CHAR String - End device report. */ 
        };

        protected override System.Array ClassAttributeEnumType()
        {
            return Enum.GetValues(typeof(eTestReportAttributes));
        }

        public eDHSP_TestReport( eMessageClass eMessageID ) : base(eMessageID)
        {
            this.Init();
        }

        public string Report
        {
            get { return this.attributeReport; }
            set { this.attributeReport = value; }
        }

        protected override void Init()
        {
            base.Init();
        }

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        protected override bool MapFromAttributs(UInt16 ID, Object oData, UInt16 iIndex)
        {
            bool retResult = true;
            // Only set for the transaction ID, so a failure in the report branch is logged with an
            // empty attribute name.
            string coAttribName = string.Empty;

            try
            {
                if ((UInt16) eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    coAttribName = "ESGIP_TRANS_ID";

                    /* transaction ID  */
                    byte[] pData = (byte[])oData;

                    object oTemp;
                    oTemp = TransactionID;

                    DeSerialize(ref pData,
                                Marshal.SizeOf(TransactionID),
                                TransactionID.GetType(),
                                ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);

                    retResult = true;
                }
                else if ((UInt16) eMessage_eDHSP.OSGIP_DHSP_OBJPTR == ID)
                {
                    //skip object pointer attribute, already read in cDHSP.MapFromDataAttribs
                }
                else
                {
                    switch((eTestReportAttributes)ID) 
                    { 
                        case eTestReportAttributes.OSGIP_TEST_REPORT_REPORT:
                        {
                            // No zero bytes are stripped, so a terminator sent by the peer remains
                            // in the string.
                            attributeReport = System.Text.Encoding.UTF8.GetString((byte[])oData);
                            // Swaps the order of the line-break pair. Example: "a\n\rb" becomes
                            // "a\r\nb".
                            attributeReport = attributeReport.Replace("\n\r", "\r\n");
                        } break;
                    }
                }
            }
            catch ( Exception ex )
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_GatewayRouterStatus:MapFromattribute failed for : " + coAttribName + " ", ex);
            }

            return retResult;
        }

        /// <param name="ID">attribute ID</param>
        /// <param name="oData">data</param>
        /// <param name="AType">attribute type</param>
        protected override bool MapToAttributs(UInt16 ID, ref Object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool retResult = true;

            try
            {
                switch((eTestReportAttributes)ID) 
                { 
                    case eTestReportAttributes.OSGIP_TEST_REPORT_REPORT:
                    {
                        // Adds the terminator to the stored field itself, so repeated calls add it
                        // only once; an empty report stays empty and encodes to zero bytes.
                        if ((attributeReport.Length > 0) && 
                            (!attributeReport.EndsWith("\0")))
                        {
                            attributeReport += "\0";
                        }
                        oData = System.Text.Encoding.UTF8.GetBytes(attributeReport);
                        AType = eAttributeTypes.ZCL_LONG_CHAR_STRING_ATTRIBUTE_TYPE;
                    } break;
                    default:
                    {
                        retResult = false;
                    } break;
                }
            }
            catch ( Exception ex )
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_GatewayRouterStatus:MapToAttribute failed: ", ex);
            }

            return retResult;
        }
    }
}
