// Stand-in helper: JSON reading and writing for the stand-ins (System.Web.Extensions' serializer, so each stand-in stays one file).
using System.Collections.Generic;
using System.Web.Script.Serialization;

namespace MirobexStandIns
{
    internal static class JsonText
    {
        private static JavaScriptSerializer Create()
        {
            return new JavaScriptSerializer { MaxJsonLength = int.MaxValue, RecursionLimit = 64 };
        }

        public static string Write(object value)
        {
            return Create().Serialize(value);
        }

        /// <summary>Objects come back as Dictionary&lt;string, object&gt;, arrays as object[].</summary>
        public static object Read(string json)
        {
            return Create().DeserializeObject(json);
        }

        public static Dictionary<string, object> Obj(object value)
        {
            return value as Dictionary<string, object>;
        }

        public static object Get(object value, string name)
        {
            var dictionary = value as Dictionary<string, object>;
            object result;
            return dictionary != null && dictionary.TryGetValue(name, out result) ? result : null;
        }
    }
}
