using System.IO;
using System.Xml.Serialization;

namespace Mitero.Library.XMLLib
{
    /// <summary>Reads and writes an object as an XML file (public fields and properties).</summary>
    public static class XmlFile
    {
        public static void Save<T>(T value, string fileName)
        {
            var folder = Path.GetDirectoryName(fileName);
            if (!string.IsNullOrEmpty(folder)) Directory.CreateDirectory(folder);
            using (var stream = File.Create(fileName))
            {
                new XmlSerializer(typeof(T)).Serialize(stream, value);
            }
        }

        public static T Load<T>(string fileName)
        {
            using (var stream = File.OpenRead(fileName))
            {
                return (T)new XmlSerializer(typeof(T)).Deserialize(stream);
            }
        }
    }
}
