/*
 * Converts objects to and from JSON with Newtonsoft.Json in two styles: plain calls with default
 * settings, and a pair that writes and reads .NET type names in the JSON. When type names are
 * read, each named type goes through a nested binder that accepts only a limited set of types.
 * ToObject therefore returns objects of the runtime types the JSON names, within that set.
 * XmlToJson turns a whole XML document into a JSON string.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Linq;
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
            // TypeNameHandling.All writes a $type entry for every object and collection, which
            // lets ToObject rebuild the runtime types instead of the declared ones.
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
            // With TypeNameHandling.All, the $type names in the JSON pick the types that are
            // created, so the binder is what limits them; T is only the expected type of the
            // result.
            var jsonSetting = new JsonSerializerSettings()
            {
                TypeNameHandling = TypeNameHandling.All,
                SerializationBinder = new OwnTypesBinder()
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
                TypeNameHandling = TypeNameHandling.All,
                SerializationBinder = new OwnTypesBinder()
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

        /// <summary>
        /// Binds a type name read from the JSON only to the program's own types (namespace Symelor), value
        /// types, strings, and arrays or System.Collections.Generic collections of these, the names ToJson
        /// writes for the program's objects; any other type named is refused, so the JSON cannot create it.
        /// </summary>
        private sealed class OwnTypesBinder : DefaultSerializationBinder
        {
            public override Type BindToType(string assemblyName, string typeName)
            {
                // The base binder resolves the name to a Type first, and the check runs on that
                // resolved type. A refused type stops the whole deserialization with
                // JsonSerializationException.
                var type = base.BindToType(assemblyName, typeName);
                if (!IsOwnType(type))
                {
                    throw new JsonSerializationException("Type " + type.FullName + " is not allowed in the JSON.");
                }

                return type;
            }

            private static bool IsOwnType(Type type)
            {
                // An array is judged by its element type, so int[] passes and object[] fails.
                if (type.IsArray)
                {
                    return IsOwnType(type.GetElementType());
                }

                // Every generic argument must pass too: List<int> passes, while List<object> fails
                // because object is not a value type, not string and not in a Symelor namespace.
                if (type.IsGenericType && !type.GetGenericArguments().All(IsOwnType))
                {
                    return false;
                }

                // Namespace is null for a type declared outside any namespace, so it falls back to
                // an empty string before StartsWith.
                return type.IsValueType || type == typeof(string) || type.Namespace == "System.Collections.Generic"
                    || (type.Namespace ?? string.Empty).StartsWith("Symelor", StringComparison.Ordinal);
            }
        }
    }
}
