using Newtonsoft.Json;
using System;
using System.Xml;

namespace Symelor.Serialization.Helper
{
    /// <summary>
    /// Json来回转换，需要引用Newtonsoft.Json
    /// </summary>
    public static class HelperJson
    {
        #region 默认设置

        /// <summary>
        /// 将对象序列化为Json格式的字符串
        /// </summary>
        public static string ToJsonString(object serializableObject)
        {
            return JsonConvert.SerializeObject(serializableObject);
        }

        /// <summary>
        ///     将Json格式的字符串反序列化为实体对象
        /// </summary>
        public static T FromJsonString<T>(string jsonString)
        {
            return JsonConvert.DeserializeObject<T>(jsonString);
        }

        public static object FromJsonString(string jsonString, Type type)
        {
            return JsonConvert.DeserializeObject(jsonString, type);
        }

        #endregion

        #region 使用NewtonsoftJson类库

        /// <summary>
        /// 对象转Json
        /// </summary>
        public static string ToJson<T>(T jsonObject) where T : class
        {
            var jsonSetting = new JsonSerializerSettings()
            {
                TypeNameHandling = TypeNameHandling.All
            };
            return JsonConvert.SerializeObject(jsonObject, jsonSetting);
        }

        /// <summary>
        /// Json转对象
        /// </summary>
        public static T ToObject<T>(this string jsonString)
        {
            var jsonSetting = new JsonSerializerSettings()
            {
                TypeNameHandling = TypeNameHandling.All
            };
            return JsonConvert.DeserializeObject<T>(jsonString, jsonSetting);
        }

        /// <summary>
        /// Json转对象
        /// </summary>
        public static object ToObject(string jsonString)
        {
            var jsonSetting = new JsonSerializerSettings()
            {
                TypeNameHandling = TypeNameHandling.All
            };
            return JsonConvert.DeserializeObject(jsonString, jsonSetting);
        }

        /// <summary>
        /// Xml格式装换成Json格式
        /// </summary>
        public static string XmlToJson(XmlDocument xmlDocument)
        {
            return JsonConvert.SerializeXmlNode(xmlDocument);
        }
        #endregion
    }
}
