using System;
using System.IO;
using System.Xml;         // necessary types for XML support
using System.Drawing;
using System.Collections;
using System.Threading;
using System.ComponentModel;
using System.Resources;

using PWUtil5.Resources;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

namespace PWUtil5.Resources
{
	/// <summary>
	/// Reader for loading PCT/DTM/DD-(de)scription data.
    /// It supports all data elements which PWUtil supports.
	/// </summary>
    /// <remarks>
    /// You should also always <say>Close()</say> after reading all element to save resource.
    /// </remarks>
    public class PWDataReader : IDisposable
    {
        // member fields

        private Stream      m_Stream = null;

        private string      m_Name    = "";
        private string      m_Version = "";

        private int         m_Disposed = 0;

        private Hashtable   m_ReaderData = null;

        private bool        m_ValidData = false;
        private bool        m_SupportResXReader = false;


        /// <summary>
        /// Restricts deserialization to the drawing types stored by the writer.
        /// </summary>
        private sealed class DrawingTypeBinder : SerializationBinder
        {
            public override Type BindToType(string assemblyName, string typeName)
            {
                if (typeName == typeof (Icon).FullName)
                {
                    return typeof (Icon);
                }
                if (typeName == typeof (Bitmap).FullName)
                {
                    return typeof (Bitmap);
                }
                if (typeName == typeof (Size).FullName)
                {
                    return typeof (Size);
                }

                throw new SerializationException ("Type not allowed: " + typeName);
            }
        }


        /// <summary>
        /// Initialize the PWDataReader.
        /// </summary>
        /// <param name="stream"> Stream to read the PCT/DTM/DD-description file.</param>
		public PWDataReader(Stream stream)
		{
			m_Stream = stream;
		}

		/// <summary>
		/// Initialize the PWDataReader with support for reading strangely formatted Resource files.
		/// </summary>
		/// <param name="stream"> Stream to read the Resource file.</param>
		/// <param name="supportresxreader">If "true", then resource-based PCT/DTM/DD-descriptions can also be read.</param>
        public PWDataReader(Stream stream, bool supportresxreader)
        {
            m_Stream = stream;
            m_SupportResXReader = supportresxreader;
        }

        ~PWDataReader()
        {
            Dispose(false);
        }

        /// <summary>
        /// Clean up the used resources.
        /// </summary>
        public void Dispose()
        {
            if (Interlocked.Exchange (ref m_Disposed, 1) == 0)
            {
                Dispose (true);
                GC.SuppressFinalize (this);
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            m_ReaderData = null;
            m_Stream = null;
        }

        /// <summary>
        /// Test if the reader could be initialized successfully.
        /// </summary>
        public bool IsValid()
        {
            bool result = false;

            if (InitializeReader() == true)
            {
                result = m_ValidData;
            }
            
            return result;
        }


        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <param name="defvalue">A default value.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out string value, string defvalue)
        {
            bool    result = false;

            value  = defvalue;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is string)
                    {
                        value = (string) item;
                        result = true;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out byte[] value)
        {
            bool    result = false;

            value  = null;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is byte[])
                    {
                        value = (byte[]) item;
                        result = true;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <param name="defvalue">A default value.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out DateTime value, DateTime defvalue)
        {
            bool    result = false;

            value  = defvalue;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is DateTime)
                    {
                        value = (DateTime) item;
                        result = true;
                    }
                }
            }
            return result;
        }


        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <param name="defvalue">A default value.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out bool value, bool defvalue)
        {
            bool    result = false;

            value  = defvalue;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is bool)
                    {
                        value = (bool) item;
                        result = true;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <param name="defvalue">A default value.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out int value, int defvalue)
        {
            bool    result = false;

            value  = defvalue;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is int)
                    {
                        value = (int) item;
                        result = true;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <param name="defvalue">A default value.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out long value, long defvalue)
        {
            bool    result = false;

            value  = defvalue;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is long)
                    {
                        value = (long) item;
                        result = true;
                    }
                }
            }

            return result;
        }

        
        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <param name="defvalue">A default value.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out Icon value, Icon defvalue)
        {
            bool    result = false;

            value  = defvalue;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is Icon)
                    {
                        value = (Icon) item;
                        result = true;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <param name="defvalue">A default value.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out Bitmap value, Bitmap defvalue)
        {
            bool    result = false;

            value  = defvalue;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is Bitmap)
                    {
                        value = (Bitmap) item;
                        result = true;
                    }
                }
            }

            return result;
        }


        /// <summary>
        /// Get the value for a specific element or the default value.
        /// </summary>
        /// <param name="name">The name of the element.</param>
        /// <param name="value">The value of the element or a default value.</param>
        /// <param name="defvalue">A default value.</param>
        /// <param name="supportenumtype">If "true", then numeric constants with meta-data informations on expected range can also be read.</param>
        /// <returns>Returns false if an error occur while reading or the element name wasn't found.</returns>
        public bool GetValue(string name, out int value, int defvalue, bool supportenumtype)
        {
            bool    result = false;

            value  = defvalue;

            if (InitializeReader() == true)
            {
                if (m_ReaderData.ContainsKey (name) == true)
                {
                    object  item = m_ReaderData[name];

                    if (item is int || (item is Enum && supportenumtype == true))
                    {
                        value = (int) item;
                        result = true;
                    }
                }
            }

            return result;
        }


        // member properties
        public string Name
        {
            get {  return m_Name;  }
        }

        public string Version
        {
            get {  return m_Version;  }
        }


        /// <summary>
        /// Release all used resources.
        /// </summary>
        public void Close()
        {
            Dispose();
        }


        /// <summary>
        /// Reads the PCT/DTM/DD-description file and store it all element at once.
        /// </summary>
        private bool InitializeReader()
        {
            bool    result = false;

            if (m_Disposed == 0)
            {
                result = true;

                if (m_ReaderData == null)
                {
                    m_ReaderData = new Hashtable ();

                    XmlTextReader reader;

                    try
                    {
                        reader = new XmlTextReader (m_Stream);
                    }
                    catch
                    {
                        reader = null;
                    }

                    if (reader != null)
                    {
                        string  datatype = "";
                        string  name     = "";
                        string  val      = "";

                        reader.WhitespaceHandling = WhitespaceHandling.None;
                        reader.XmlResolver = null;

                        reader.NameTable.Add(Consts.CELEMENT_ROOT);
                        reader.NameTable.Add(Consts.CELEMENT_HEADER);
                        reader.NameTable.Add(Consts.CELEMENT_DATA);
                        reader.NameTable.Add(Consts.CELEMENT_VALUE);
                        reader.NameTable.Add(Consts.CATTRIBUTE_NAME);
                        reader.NameTable.Add(Consts.CATTRIBUTE_DATATYPE);
                        reader.NameTable.Add(Consts.CATTRIBUTE_VERSION);

                        bool    skipRead = false;

                        while(skipRead || reader.Read())
                        {
                            skipRead = false;
                            if (reader.NodeType == XmlNodeType.Element)
                            {
                                switch(reader.LocalName)
                                {
                                case Consts.CELEMENT_HEADER:
                                    // at first test the header element
                                    m_Name = reader.GetAttribute (Consts.CATTRIBUTE_NAME);
                                    m_Version = reader.GetAttribute (Consts.CATTRIBUTE_VERSION);
                                    m_ValidData = true;    // ok, it is a valid xml-based pwdata element.
                                    break;
                                case Consts.CELEMENT_DATA:
                                    name = reader.GetAttribute (Consts.CATTRIBUTE_NAME);
                                    if (name == null)
                                    {
                                        continue;
                                    }

                                    datatype = reader.GetAttribute (Consts.CATTRIBUTE_DATATYPE);
                                    val = reader.ReadElementString ();
                                    skipRead = true;    // reader already stands on the next node

                                    if (datatype == enumPWDatatype.PWInt32.ToString())
                                    {
                                        m_ReaderData.Add (name, Convert.ToInt32 (val));
                                    }
                                    else if(datatype == enumPWDatatype.PWInt64.ToString())
                                    {
                                        m_ReaderData.Add (name, Convert.ToInt64 (val));
                                    }
                                    else if(datatype == enumPWDatatype.PWBoolean.ToString())
                                    {
                                        TypeConverter converter = TypeDescriptor.GetConverter (typeof (bool));

                                        m_ReaderData.Add (name, converter.ConvertFromInvariantString (val));
                                    }
                                    else if(datatype == enumPWDatatype.PWDate.ToString())
                                    {
                                        TypeConverter converter = TypeDescriptor.GetConverter (typeof (DateTime));

                                        m_ReaderData.Add (name, converter.ConvertFromInvariantString (val));
                                    }
                                    else if(datatype == enumPWDatatype.PWString.ToString())
                                    {
                                        m_ReaderData.Add (name, val);
                                    }
                                    else if(datatype == enumPWDatatype.PWByteArray.ToString())
                                    {
                                        m_ReaderData.Add (name, Convert.FromBase64String (val));
                                    }
                                    else if(datatype == enumPWDatatype.PWIcon.ToString())
                                    {
                                        if (val != "")
                                        {
                                            BinaryFormatter  formatter = new BinaryFormatter ();
                                            formatter.Binder = new DrawingTypeBinder ();
                                            MemoryStream stream = new MemoryStream (Convert.FromBase64String (val));

                                            m_ReaderData.Add (name, formatter.Deserialize (stream));
                                        }
                                        else
                                        {
                                            m_ReaderData.Add (name, null);
                                        }
                                    }
                                    else if(datatype == enumPWDatatype.PWBitmap.ToString())
                                    {
                                        if (val != "")
                                        {
                                            BinaryFormatter  formatter = new BinaryFormatter ();
                                            formatter.Binder = new DrawingTypeBinder ();
                                            MemoryStream stream = new MemoryStream (Convert.FromBase64String (val));

                                            m_ReaderData.Add (name, formatter.Deserialize (stream));
                                        }
                                        else
                                        {
                                            m_ReaderData.Add (name, null);
                                        }
                                    }
                                    break;
                                }
                            }
                        }


                        // special for QuaneVel Manager 3.5 PCT- and DTM-description
                        if (m_ValidData == false && m_SupportResXReader == true)
                        {
                            ResXResourceReader reader2;
                            try
                            {
                                m_Stream.Seek (0, SeekOrigin.Begin);
                                reader2 = new ResXResourceReader (m_Stream);
                            }
                            catch
                            {
                                reader2 = null;
                            }


                            if (reader2 != null)
                            {
                                m_Name    = reader2.ToString ();
                                m_Version = "0";
                                
                                foreach (DictionaryEntry entry in reader2)
                                {
                                    m_ReaderData.Add (entry.Key, entry.Value);
                                }

                                m_ValidData = true;
                            }
                        }
                    }
                }
            }

            return result;
        }
	}
}
