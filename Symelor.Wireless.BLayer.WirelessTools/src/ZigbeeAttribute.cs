using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Maps each wireless attribute type to the byte length of its data. Negative results are codes
    /// for types without a fixed length, so callers must test the sign before using the result as a
    /// byte count.
    /// </summary>
    public static class ZigbeeAttribute
    {
        /// <summary>
        /// Gets the attribute length.
        /// </summary>
        /// <param name="AttributeType">Type of the attribute.</param>
        /// <returns></returns>
        public static int GetAttributeLength(eAttributeTypes AttributeType)
        {
            // Every case overwrites this value, so the initial 0 is never what gets returned.
            int len = 0;

            switch (AttributeType)
            { 
		      case eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE:       
                len = 0;
                break;
              case eAttributeTypes.ZCL_DATA8_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE:
                len = 1;
                break;
              case eAttributeTypes.ZCL_BITMAP16_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_INT16S_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_CLUSTER_ID_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_ATTRIBUTE_ID_ATTRIBUTE_TYPE:
                len = 2;
                break;
              case eAttributeTypes.ZCL_BITMAP32_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_INT32S_ATTRIBUTE_TYPE:              
                len = 4;
                break;
              // The short octet and char string types share -1, which keeps them apart from the
              // long string types (-3).
              case eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE:
                len = -1;
                break;                                    
              case eAttributeTypes.ZCL_LONG_OCTET_STRING_ATTRIBUTE_TYPE:
              case eAttributeTypes.ZCL_LONG_CHAR_STRING_ATTRIBUTE_TYPE:
                // The long string types share -3 with the structure type, so a caller cannot tell
                // these apart from the result alone.
                len = -3;
                break;
              // -2 is returned only for the custom blob type.
              case eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE:
                len = -2;
                break;                
              case eAttributeTypes.ZCL_STRUCTURE_ATTRIBUTE_TYPE:
                len = -3;
                break;  
              // Same 4-byte length as the 32-bit types, listed apart from them.
              case eAttributeTypes.ZCL_DATA32_ATTRIBUTE_TYPE:
                len = 4;
                break;        
              // -4 marks any type not listed here. A newly added enum member lands here until it
              // is given a case.
              default:
                len = -4;
                break;
            }            
            return len; 
        }               
    }
}
