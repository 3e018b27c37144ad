/*
 * Static helpers that save an object to a file and load it back, either as XML through
 * XmlSerializer or in binary form through BinaryFormatter. Both loaders use a retry loop that
 * reopens a file that cannot be opened, waiting 500 ms between attempts. They report any failure,
 * whether in opening or in deserializing, by tracing it and returning null. Both savers create or
 * truncate the target file and return false on failure. The binary loader installs TypeBinder so
 * that only types reachable from the requested type can be built.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Serialization;
using System.Text;
using System.Threading;
using System.Runtime.Serialization.Formatters.Binary;

namespace SensorMonitorTool.Modules
{
    /// <summary>
    /// Serialization
    /// </summary>
    public static class Serialize
    {
        /// <summary>
        /// DeserializeFromXML
        /// </summary>
        /// <param name="path"></param>
        /// <param name="type"></param>
        /// <param name="retrycount"></param>
        /// <returns></returns>
        public static object DeserializeFromXML(string path, Type type, int retrycount)
        {
            object ret = null;

            FileStream filestream = null;

            //Processing of retrying for the sake of securing the exclusive control of a file
            int cnt = 0;
            // The number of attempts equals retrycount, with a minimum of one. With retrycount 3
            // and a locked file, three opens are tried with a 500 ms wait after each failure,
            // about 1.5 s in all; with 0, the first failure breaks out at once. A successful open
            // sets cnt past retrycount to end the loop.
            do
            {
                try
                {
                    filestream = new FileStream(path, FileMode.Open, FileAccess.Read);
                    cnt = retrycount + 1;
                }
                catch (Exception e)
                {
                    Trace.WriteLine(string.Format("{0} {1}", e.Message, e.StackTrace));
                    cnt++;
                    if (cnt > retrycount)
                    {
                        break;
                    }

                    Thread.Sleep(500);
                }
            } while (cnt < retrycount);

            // filestream stays null when every attempt failed, so the method returns null without
            // reaching the serializer.
            if (filestream != null)
            {
                try
                {
                    // Serializing and saving XML XmlSerializer
                    XmlSerializer serializer = new XmlSerializer(type);

                    XmlReaderSettings settings = new XmlReaderSettings();
                    // Prohibit makes a document that contains a DOCTYPE throw, and the null
                    // resolver stops external references from being fetched; either failure is
                    // caught and gives null.
                    settings.DtdProcessing = DtdProcessing.Prohibit;
                    settings.XmlResolver = null;

                    // Reading from the file
                    ret = serializer.Deserialize(XmlReader.Create(filestream, settings));
                }
                catch (Exception e)
                {
                    Trace.WriteLine(string.Format("{0} {1}", e.Message, e.StackTrace));
                }
                finally
                {
                    // The stream is closed in every case, including after a failed read.
                    filestream.Close();
                    filestream.Dispose();
                }
            }

            return ret;
        }
        /// <summary>
        /// DeserializeFromBinary
        /// </summary>
        /// <param name="path"></param>
        /// <param name="type"></param>
        /// <param name="retrycount"></param>
        /// <returns></returns>
        public static object DeserializeFromBinary(string path, Type type, int retrycount)
        {
            object ret = null;

            FileStream filestream = null;

            //Processing of retrying for the sake of securing the exclusive control of a file
            int cnt = 0;
            // Same retry rule as DeserializeFromXML.
            do
            {
                try
                {
                    filestream = new FileStream(path, FileMode.Open, FileAccess.Read);
                    cnt = retrycount + 1;
                }
                catch (Exception e)
                {
                    Trace.WriteLine(string.Format("{0} {1}", e.Message, e.StackTrace));
                    cnt++;
                    if (cnt > retrycount)
                    {
                        break;
                    }

                    Thread.Sleep(500);
                }
            } while (cnt < retrycount);

            if (filestream != null)
            {
                try
                {
                    // Reading from the file; only the type asked for and the types it holds are built
                    BinaryFormatter bin = new BinaryFormatter();
                    // The formatter consults the binder for the type names in the stream; a name
                    // outside the set makes Deserialize throw SerializationException, which the
                    // catch turns into a null result.
                    bin.Binder = new TypeBinder(type);
                    ret = bin.Deserialize(filestream);
                }
                catch (Exception e)
                {
                    Trace.WriteLine(string.Format("{0} {1}", e.Message, e.StackTrace));
                }
                finally
                {
                    filestream.Close();
                    filestream.Dispose();
                }
            }

            return ret;
        }

        /// <summary>
        /// SerializeToXML
        /// </summary>
        /// <param name="path"></param>
        /// <param name="obj"></param>
        /// <param name="type"></param>
        /// <returns></returns>
        public static bool SerializeToXML(string path, object obj, Type type, FileShare share)
        {
            bool ret = false;

            //Write in File
            FileStream filestream = null;

            try
            {
                // FileMode.Create truncates an existing file before serializing, so a failure
                // partway through returns false and can leave the file partly written; share sets
                // which other opens may proceed meanwhile.
                filestream = new FileStream(path, FileMode.Create, FileAccess.Write, share);

                // Writing to the file
                TextWriter writer = new StreamWriter(filestream, Encoding.Unicode);

                // Serializing and saving in XML XmlSerializer
                XmlSerializer serializer = new XmlSerializer(type);
                // The writer uses Encoding.Unicode, so the saved XML is UTF-16.
                serializer.Serialize(writer, obj);

                ret = true;
            }
            catch (Exception e)
            {
                Trace.WriteLine(string.Format("{0}:{1}", e.Message, e.StackTrace));
            }
            finally
            {
                if (filestream != null)
                {
                    filestream.Flush();
                    filestream.Close();
                    filestream.Dispose();
                }
            }

            return ret;
        }

        /// <summary>
        /// SerializeToBinary
        /// </summary>
        /// <param name="path"></param>
        /// <param name="obj"></param>
        /// <param name="type"></param>
        /// <returns></returns>
        public static bool SerializeToBinary(string path, object obj, Type type, FileShare share)
        {
            bool ret = false;

            //Write in File
            FileStream filestream = null;

            try
            {
                // Same truncate-then-write rule as SerializeToXML; the binary form goes straight
                // to the stream.
                filestream = new FileStream(path, FileMode.Create, FileAccess.Write, share);

                // Writing to the file
                BinaryFormatter bin = new BinaryFormatter();
                bin.Serialize(filestream, obj);

                ret = true;
            }
            catch (Exception e)
            {
                Trace.WriteLine(string.Format("{0}:{1}", e.Message, e.StackTrace));
            }
            finally
            {
                if (filestream != null)
                {
                    filestream.Flush();
                    filestream.Close();
                    filestream.Dispose();
                }
            }

            return ret;
        }

        /// <summary>
        /// Binds the type that DeserializeFromBinary is asked for, the types of its fields, their
        /// elements and type arguments, and refuses any other type that a file names.
        /// </summary>
        private sealed class TypeBinder : SerializationBinder
        {
            /// <summary>
            /// Every type a file may name; the constructor fills the set once, and BindToType only
            /// reads it afterwards.
            /// </summary>
            private readonly HashSet<Type> types = new HashSet<Type>();

            public TypeBinder(Type type)
            {
                Add(type);
            }

            private void Add(Type type)
            {
                // Null covers a missing element type or base type; a type already in the set
                // returns early, which also stops the recursion on types that refer to themselves.
                if (type == null || !types.Add(type))
                {
                    return;
                }
                Add(type.GetElementType());
                foreach (var argument in type.GetGenericArguments())
                {
                    Add(argument);
                }
                // GetFields without DeclaredOnly skips private fields of base classes, which is
                // why the base type is walked as well. For example, for Order deriving from Entity
                // with a Line[] field, the set gains Order, Line[], Line and Entity, along with
                // their base types and field types.
                foreach (var field in type.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
                {
                    Add(field.FieldType);
                }
                Add(type.BaseType);
            }

            public override Type BindToType(string assemblyName, string typeName)
            {
                // The names are joined into an assembly-qualified name; a name that does not
                // resolve, or that resolves to a type outside the set, is refused with its type
                // name as the message.
                var type = Type.GetType(typeName + ", " + assemblyName);
                if (type == null || !types.Contains(type))
                {
                    throw new SerializationException(typeName);
                }
                return type;
            }
        }
    }
}
