// Stand-in for the maker's Zenvitor.Infrastructure.Extension library: DeepClone, a deep copy of a
// [Serializable] object graph through BinaryFormatter.
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace Zenvitor.Infrastructure.Extension
{
    public static class CloneExtension
    {
        public static T DeepClone<T>(this T obj)
        {
            if (obj == null)
                return default(T);
            using (MemoryStream ms = new MemoryStream())
            {
                BinaryFormatter bf = new BinaryFormatter();
                bf.Serialize(ms, obj);
                ms.Position = 0;
                return (T)bf.Deserialize(ms);
            }
        }
    }
}
