/*
 * Turns objects into JSON text and back with Newtonsoft.Json's default settings, keeping no state
 * between calls.
 */
namespace LanteLin.Sources
{
    public class Serializer
    {
        public string Serialize<T>(T obj)
        {
            return Newtonsoft.Json.JsonConvert.SerializeObject(obj);
        }

        public T Deserialize<T>(string obj)
        {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(obj);
        }
    }
}
