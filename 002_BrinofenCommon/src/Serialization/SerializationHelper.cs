using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Data.SqlTypes;
using System.Text;
using Brinofen.Common.Cache;
using System.Web.Caching;

namespace Brinofen.Common.Serialization
{
    /// <summary>
    /// Common serialization helpers for use by other classes
    /// </summary>
    public class SerializationHelper
    {
        /// <summary>
        /// The cache key for the serializers
        /// </summary>
        public const string XmlSerializerCacheKey = "Brinofen.Common.Serialization.XmlSerializers";

        /// <summary>
        /// Returns an object from a byte array, or a default value
        /// </summary>
        /// <typeparam name="T">The type of object which has been serialised into the byte array</typeparam>
        /// <param name="data">The serialised data</param>
        /// <param name="defaultVal">The value to return if the data cannot be deserilaised into T</param>
        /// <returns>The deserialised object, or the default value</returns>
        public static T TryDeserialise<T>(byte[] data, T defaultVal)
        {
            T retVal = defaultVal;
            if (data != null)
            {
                retVal = defaultVal;
                try
                {
                    retVal = (T)Deserialise(data);
                }
                catch (System.Runtime.Serialization.SerializationException)
                {
                    //  data wasn't as expected - retain init value
                }
            }
            return retVal;
        }

        /// <summary>
        /// Deserialises a byte array to an object using the .NET Binary Formatter and
        /// the Serilaisation conventions - see MSDN for more information
        /// </summary>
        /// <param name="data">The byte array to deserialise</param>
        public static object Deserialise(byte[] data)
        {
            //  nothing to read, go home
            if (data == null) return null;

            //  return object
            object retVal = new object();

            BinaryFormatter formatter = new BinaryFormatter();
            using (MemoryStream dataStream = new MemoryStream())
            {
                dataStream.Write(data, 0, data.Length);
                dataStream.Seek(0, SeekOrigin.Begin);
                retVal = formatter.Deserialize(dataStream);
            }
            return retVal;
        }

        /// <summary>
        /// Serialises any serializeable object into a byte array suitable for passing into an 
        /// SQLVarBinary column. Uses the Serialization and .NET Binary convention.
        /// </summary>
        /// <param name="target">A serializable object</param>
        /// <returns>A byte array</returns>
        public static byte[] Serialise(object target)
        {
            BinaryFormatter formatter = new BinaryFormatter();

            //  use a memory stream for the ops
            using (MemoryStream dataStream = new MemoryStream())
            {
                //  write the formatted data to the memory stream; reset the
                //  pointer
                formatter.Serialize(dataStream, target);
                dataStream.Seek(0, SeekOrigin.Begin);

                //  convert the memory stream to a byte array using a reader
                BinaryReader reader = new BinaryReader(dataStream);
                return reader.ReadBytes(Convert.ToInt32(reader.BaseStream.Length));
            }
        }

        /// <summary>
        /// Serialises any serializeable object into a XmlDocument
        /// </summary>
        /// <typeparam name="T">The type of object to serialise</typeparam>
        /// <param name="data">A serializable object</param>
        /// <returns>An XmlDocument</returns>
        public XmlDocument SerializeToXmlDocument<T>(T data)
        {
            return SerializeToXmlDocument<T>(data, null);
        }

        /// <summary>
        /// Serialises any serializeable object into a XmlDocument
        /// </summary>
        /// <typeparam name="T">The type of object to serialise</typeparam>
        /// <param name="data">The object to serialise</param>
        /// <param name="nameSpaces">The namespaces to use</param>
        /// <returns>An XmlDocument</returns>
        public XmlDocument SerializeToXmlDocument<T>(T data, XmlSerializerNamespaces nameSpaces)
        {
            XmlDocument retVal = new XmlDocument();
            XmlSerializer serializer = new XmlSerializer(typeof(T));

            using (MemoryStream dataStream = new MemoryStream())
            {
                serializer.Serialize(dataStream, data, nameSpaces);
                dataStream.Seek(0, SeekOrigin.Begin);
                retVal.Load(dataStream);
            }

            return retVal;
        }

        /// <summary>
        /// Uses Xml deserialisation to convert an XmlReader stream to an object. 
        /// </summary>
        /// <typeparam name="T">The type of object to emit</typeparam>
        /// <param name="reader">The XmlReader containing the XmlSerialisation encoded instance of T</param>
        /// <param name="extraTypes">Extra types, to enable serialising interfaces</param>
        /// <returns>An instance of T</returns>
        public static T XmlDeserialise<T>(XmlReader reader, Type[] extraTypes)
        {
            XmlSerializer serializer = CreateXmlSerializer<T>(extraTypes);
            return (T)serializer.Deserialize(reader);
        }

        /// <summary>
        /// Uses Xml deserialisation to convert an Xml stream to an object. Use this when possible 
        /// to improve performance
        /// </summary>
        /// <typeparam name="T">The type of object to emit</typeparam>
        /// <param name="stream">The stream containing the Xml encoded instance of T</param>
        /// <param name="extraTypes">Extra types, to enable serialising interfaces</param>
        /// <returns>An instance of T</returns>
        public static T XmlDeserialise<T>(Stream stream, Type[] extraTypes)
        {
            XmlSerializer serializer = CreateXmlSerializer<T>(extraTypes);
            return (T)serializer.Deserialize(stream);
        }

        /// <summary>
        /// Uses Xml Serialisation to convert an object to a string. Use this when possible 
        /// to improve performance
        /// </summary>
        /// <typeparam name="T">The type of object to emit</typeparam>
        /// <param name="subject">The object serialise</param>
        /// <param name="extraTypes">Extra types, to enable serialising interfaces</param>
        /// <returns>A string encoding of T</returns>
        public static string XmlSerialiseToString<T>(T subject, Type[] extraTypes)
        {
            return XmlSerialiseToString<T>(subject, extraTypes, null);
        }

        /// <summary>
        /// Uses Xml Serialisation to convert an object to a string. Use this when possible 
        /// to improve performance
        /// </summary>
        /// <typeparam name="T">The type of object to emit</typeparam>
        /// <param name="subject">The object serialise</param>
        /// <param name="extraTypes">Extra types, to enable serialising interfaces</param>
        /// <param name="serializerNamespaces">The serialiser namespaces</param>
        /// <returns>A string encoding of T</returns>
        public static string XmlSerialiseToString<T>(T subject, Type[] extraTypes, XmlSerializerNamespaces serializerNamespaces)
        {
            //  get a string from the stream
            using (MemoryStream stream = XmlSerialise<T>(subject, extraTypes, serializerNamespaces))
                using (StreamReader reader = new StreamReader(stream))
                    return reader.ReadToEnd();
        }

        /// <summary>
        /// Uses Xml Serialisation to convert an object to a Sql XML type. Use this when possible 
        /// to improve performance
        /// </summary>
        /// <typeparam name="T">The type of object to emit</typeparam>
        /// <param name="subject">The object serialise</param>
        /// <param name="extraTypes">Extra types, to enable serialising interfaces</param>
        /// <returns>A SqlXml encoding of T</returns>
        public static SqlXml XmlSerialiseToSqlXml<T>(T subject, Type[] extraTypes)
        {
            return new SqlXml(XmlSerialise<T>(subject, extraTypes));
        }

        /// <summary>
        /// Uses Xml Serialisation to convert an object to a memory stream. Use this when possible 
        /// to improve performance
        /// </summary>
        /// <typeparam name="T">The type of object to emit</typeparam>
        /// <param name="subject">The object serialise</param>
        /// <param name="extraTypes">Extra types, to enable serialising interfaces</param>
        /// <param name="serializerNamespaces">The serialiser namespaces</param>
        /// <returns>A memoery stream encoding of T</returns>
        public static MemoryStream XmlSerialise<T>(T subject, Type[] extraTypes, XmlSerializerNamespaces serializerNamespaces)
        {
            //  create a serializer
            XmlSerializer serializer = CreateXmlSerializer<T>(extraTypes);

            //  construct the output stream
            MemoryStream stream = new MemoryStream();

            //  serialise the object
            serializer.Serialize(stream, subject, serializerNamespaces);
            stream.Seek(0, SeekOrigin.Begin);

            return stream;
        }

        /// <summary>
        /// Uses Xml Serialisation to convert an object to a memory stream. Use this when possible 
        /// to improve performance
        /// </summary>
        /// <typeparam name="T">The type of object to emit</typeparam>
        /// <param name="subject">The object serialise</param>
        /// <param name="extraTypes">Extra types, to enable serialising interfaces</param>
        /// <returns>A memoery stream encoding of T</returns>
        public static MemoryStream XmlSerialise<T>(T subject, Type[] extraTypes)
        {
            return XmlSerialise<T>(subject, extraTypes, null);
        }

        /// <summary>
        /// Uses Xml Serialisation to convert an object to a memory stream. Use this when possible 
        /// to improve performance
        /// </summary>
        /// <typeparam name="T">The type of object to emit</typeparam>
        /// <param name="subject">The object serialise</param>
        /// <returns>A memoery stream encoding of T</returns>
        public static MemoryStream XmlSerialise<T>(T subject)
        {
            return XmlSerialise<T>(subject, null, null);
        }

        public static XmlSerializer CreateXmlSerializer<T>(Type[] extraTypes)
        {
            if (extraTypes != null)
            {
                XmlSerializer serializer = null;

                ThreadSafeDictionary<string, XmlSerializer> allSerializers = CommonCache.Get<ThreadSafeDictionary<string, XmlSerializer>>(XmlSerializerCacheKey);

                if (allSerializers == null)
                {
                    allSerializers = new ThreadSafeDictionary<string, XmlSerializer>();
                    CommonCache.Insert(XmlSerializerCacheKey, allSerializers, System.Web.Caching.Cache.NoAbsoluteExpiration, System.Web.Caching.Cache.NoSlidingExpiration);
                }

                string key = typeof(T).ToString() + "*" + GenerateKey(extraTypes);

                if (!allSerializers.TryGetValue(key, out serializer))
                {
                    serializer = new XmlSerializer(typeof(T), extraTypes);
                    allSerializers[key] = serializer;
                }

                return serializer;
            }
            else
            {
                return new XmlSerializer(typeof(T));
            }
        }

        private static string GenerateKey(Type[] extraTypes)
        {
            StringBuilder builder = new StringBuilder();

            foreach (Type type in extraTypes)
                builder.AppendFormat("{0}*", type.ToString());

            return builder.ToString();
        }
    }
}
