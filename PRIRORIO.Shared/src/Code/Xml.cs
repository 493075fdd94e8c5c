/*
 * Parses XML text or bytes into an XmlDocument whose XmlResolver is null, so external resources
 * are not fetched.
 */
using System.IO;
using System.Xml;

namespace PRIRORIO.Shared.Code
{
    public static class Xml
    {
        public static XmlDocument LoadXml(string Xml)
        {
            // The string is encoded as UTF-8 bytes, which the StreamReader below reads back with
            // its default UTF-8 decoding.
            return LoadXml(System.Text.Encoding.UTF8.GetBytes(Xml));
        }

        public static XmlDocument LoadXml(byte[] Bytes)
        {
            XmlDocument xmlDocument = new XmlDocument();
            xmlDocument.XmlResolver = null;
            using (MemoryStream ms = new MemoryStream(Bytes))
            {
                using (StreamReader reader = new StreamReader(ms))
                {
                    reader.BaseStream.Flush();
                    reader.BaseStream.Position = 0;
                    xmlDocument.Load(reader);
                }
            }
            return xmlDocument;
        }
    }
}
