/*
 * Returns the byte length of the object's BinaryFormatter serialization into a memory stream, or 0
 * for null. Every type reached from the object must be marked Serializable.
 */
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace SelreMex.Util
{
    public static class Extensions
    {
        public static long SizeRawBytes(this object source)
        {
            if (source == null)
            {
                return 0;
            }
            using (Stream s = new MemoryStream())
            {
                BinaryFormatter formatter = new BinaryFormatter();
                formatter.Serialize(s, source);
                return s.Length;
            }
        }
    }
}
