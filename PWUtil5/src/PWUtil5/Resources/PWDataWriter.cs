/*
 * Writes named, typed values as an XML document to a stream that the caller supplies. The first
 * AddData call creates the XmlTextWriter in InitializeWriter, which writes the XML declaration,
 * opens the root element and writes a complete header element with the name and version. Each
 * AddData call then appends one data item element with name and dataType attributes and a nested
 * Value element. Dispose closes the root element, flushes and closes the writer and then closes
 * the stream, so the document is only complete after Close or Dispose. Binary payloads are stored
 * as Base64 text split into 80-character lines by FormatString.
 */
using System;
using System.IO;
using System.Xml;         // necessary types for XML support
using System.Drawing;
using System.Threading;
using System.ComponentModel;
using System.Text;
using System.Runtime.Serialization.Formatters.Binary;

namespace PWUtil5.Resources
{
    /// <summary>
    /// Writer for saving PCT/DTM/DD-(de)scription data.
    /// It supports string, int, long, date, boolean, byte[], Bitmap and Icon data elements.
    /// </summary>
    /// <remarks>
    /// When you add any data element write access to the PCT/DTM or DD-(de)scription file is initialized.
    /// This class should always be closed by saving the last element.
    ///</remarks>
    public class PWDataWriter : IDisposable
    {
        // member fields

        private Stream      m_Stream;
        /// <summary>
        /// Null until the first AddData call, then kept open across calls; the root element stays
        /// open until Dispose.
        /// </summary>
        private XmlTextWriter  m_Xml;

        /// <summary>
        /// Header values are written only once, when InitializeWriter first creates the XML writer.
        /// </summary>
        private string      m_Name    = "";
        private string      m_Version = "";

        /// <summary>
        /// 0 while usable; Dispose sets it to 1, after which InitializeWriter returns false and
        /// every AddData call writes nothing.
        /// </summary>
        private int         m_Disposed;     


        /// <summary>
        /// Initialize the PWDataWriter.
        /// </summary>
        /// <param name="stream">Stream reference is used to write the PCT/DTM/DD-description file.</param>
        /// <param name="name">The name of the element.</param>
        ///  <param name="version">The version of the element.</param>
        public PWDataWriter(Stream stream, string name, string version)
        {
            // Nothing is written here; the stream is first touched by the first AddData call and
            // is closed by Dispose, so the writer owns it.
            m_Stream    = stream;
            m_Name      = name;
            m_Version   = version;
        }

        ~PWDataWriter()
        {
            // With false, Dispose writes and flushes nothing and closes nothing; it only drops the
            // references, so unflushed XML is lost if Close was never called.
            Dispose(false);
        }

        /// <summary>
        ///  Clean up the used resources.
        /// </summary>
        public void Dispose()
        {
            // Interlocked.Exchange lets only the first call run the cleanup, even under concurrent
            // calls, so the root end tag is never written twice.
            if (Interlocked.Exchange (ref m_Disposed, 1) == 0)
            {
                Dispose (true);
                GC.SuppressFinalize (this);
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing == true)
            {
                if (m_Xml != null)
                {
                    // The header and every item are already closed, so the only element still open
                    // is the root opened in InitializeWriter.
                    m_Xml.WriteEndElement();
                    m_Xml.Flush ();
                    m_Xml.Close ();
                }
                 
                // Runs even when no data was ever added; in that case m_Xml is null and the stream
                // is closed with nothing written to it.
                if (m_Stream != null)
                {
                    m_Stream.Close ();
                }
            }

            m_Xml    = null;
            m_Stream = null;
        }

        // private methods

        private bool InitializeWriter()
        {
            bool retval = false;

            // After Dispose this returns false, which is how every AddData overload becomes a
            // no-op.
            if (m_Disposed == 0)
            {
                retval = true;

                if (m_Xml == null)
                {
                    // The XML writer wraps the caller's stream directly with UTF-8 encoding.
                    m_Xml = new XmlTextWriter (m_Stream, System.Text.Encoding.UTF8);

                    m_Xml.Formatting = Formatting.Indented;

                    m_Xml.WriteStartDocument ();
                    // The root is opened but left open for the items; only Dispose closes it.
                    m_Xml.WriteStartElement(Consts.CELEMENT_ROOT);

                    // The reader treats a document as valid when it finds this header element.
                    m_Xml.WriteStartElement(Consts.CELEMENT_HEADER);
                    m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, m_Name);
                    m_Xml.WriteAttributeString(Consts.CATTRIBUTE_VERSION, m_Version);
                    m_Xml.WriteEndElement();
                }
            }

            return retval;
        }

        /// <summary>
        /// Format a string with newlines that it is better readable in editors like WordPad.
        /// </summary>
        /// <param name="data">The byte array to convert.</param>
        public static string FormatString(byte[] data)
        {
            // Convert.ToBase64String throws ArgumentNullException for a null array, so a null
            // byte[] passed to AddData fails here.
            string  str = Convert.ToBase64String (data);

            // Base64 text of 80 characters or fewer is returned unchanged, with no added line
            // breaks.
            if (str.Length <= 80)
            {
                return str;
            }

            int         i   = 0;
            // The capacity is only an estimate: each 80-character line gains 10 characters (CRLF
            // plus eight spaces).
            StringBuilder   sb  = new StringBuilder( str.Length * 110 / 80);

            // The loop runs only while more than 80 characters remain, so the final chunk of 1 to
            // 80 characters comes after it. For example, with 200 characters the loop stops at i =
            // 160, giving chunks 0–79 and 80–159 and a tail of 40; with exactly 160 characters the
            // tail is the full 80, never empty.
            for (; i<str.Length-80; i+=80)
            {
                // Convert.FromBase64String ignores whitespace, so these line breaks and
                // indentation do not change the decoded bytes.
                sb.Append ("\r\n        ");
                sb.Append (str, i, 80);
            }
            sb.Append ("\r\n        ");
            sb.Append (str, i, str.Length-i); 
            // The trailing newline puts the closing tag on its own line.
            sb.Append ("\r\n");

            return sb.ToString();
        }
        

        // member functions.

        public void AddData(string name, string value)
        {
            // If the writer was disposed, the value is dropped without an error.
            if (InitializeWriter() == true)
            {
                m_Xml.WriteStartElement(Consts.CELEMENT_DATA);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, name);
                // The enum member name, for example "PWString", is the text the reader compares
                // against.
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_DATATYPE, enumPWDatatype.PWString.ToString());
                    m_Xml.WriteStartElement(Consts.CELEMENT_VALUE);
                    m_Xml.WriteString(value);
                    // WriteFullEndElement writes an explicit end tag even for an empty string, so
                    // the Value element is never self-closing.
                    m_Xml.WriteFullEndElement();
                m_Xml.WriteEndElement();
            }
        }
        
        public void AddData(string name, int value)
        {
            if (InitializeWriter() == true)
            {
                m_Xml.WriteStartElement(Consts.CELEMENT_DATA);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, name);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_DATATYPE, enumPWDatatype.PWInt32.ToString());
                    m_Xml.WriteStartElement(Consts.CELEMENT_VALUE);
                    m_Xml.WriteString(value.ToString());
                    m_Xml.WriteFullEndElement();
                m_Xml.WriteEndElement();
            }
        }
        
        public void AddData(string name, DateTime value)
        {
            if (InitializeWriter() == true)
            {
                // The invariant-culture converter matches the reader's ConvertFromInvariantString,
                // so the date text does not depend on the machine's culture.
                TypeConverter converter = TypeDescriptor.GetConverter(value.GetType ());

                m_Xml.WriteStartElement(Consts.CELEMENT_DATA);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, name);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_DATATYPE, enumPWDatatype.PWDate.ToString());
                    m_Xml.WriteStartElement(Consts.CELEMENT_VALUE);
                    m_Xml.WriteString(converter.ConvertToInvariantString(value));
                    m_Xml.WriteFullEndElement();
                m_Xml.WriteEndElement();
            }
        }
        
        public void AddData(string name, bool value)
        {
            if (InitializeWriter() == true)
            {
                // This uses the invariant converter, paired with the reader's
                // ConvertFromInvariantString for PWBoolean.
                TypeConverter converter = TypeDescriptor.GetConverter(value.GetType ());

                m_Xml.WriteStartElement(Consts.CELEMENT_DATA);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, name);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_DATATYPE, enumPWDatatype.PWBoolean.ToString());
                    m_Xml.WriteStartElement(Consts.CELEMENT_VALUE);
                    m_Xml.WriteString(converter.ConvertToInvariantString(value));
                    m_Xml.WriteFullEndElement();
                m_Xml.WriteEndElement();
            }
        }

        public void AddData(string name, byte[] value)
        {
            if (InitializeWriter() == true)
            {
                m_Xml.WriteStartElement(Consts.CELEMENT_DATA);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, name);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_DATATYPE, enumPWDatatype.PWByteArray.ToString());
                    m_Xml.WriteStartElement(Consts.CELEMENT_VALUE);
                    // FormatString Base64-encodes the array and splits it into lines.
                    m_Xml.WriteString (FormatString (value));
                    m_Xml.WriteFullEndElement();
                m_Xml.WriteEndElement();
            }
        }

        public void AddData(string name, Icon value)
        {
            if (InitializeWriter() == true)
            {
                m_Xml.WriteStartElement(Consts.CELEMENT_DATA);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, name);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_DATATYPE, enumPWDatatype.PWIcon.ToString());
                    m_Xml.WriteStartElement(Consts.CELEMENT_VALUE);

                    // A null icon is written as an empty Value, and the reader turns empty text
                    // for PWIcon back into a null entry.
                    if (value != null)
                    {
                        MemoryStream stream = new MemoryStream ();
                        BinaryFormatter formatter = new BinaryFormatter ();

                        // The reader deserializes this payload with a binder that accepts only
                        // Icon, Bitmap and Size types.
                        formatter.Serialize (stream, value);

                        m_Xml.WriteString (FormatString (stream.ToArray ()));
                    }
                    else
                    {
                        m_Xml.WriteString ("");
                    }
                    
                    m_Xml.WriteFullEndElement();
                m_Xml.WriteEndElement();
            }
        }

        public void AddData(string name, Bitmap value)
        {
            if (InitializeWriter() == true)
            {
                m_Xml.WriteStartElement(Consts.CELEMENT_DATA);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, name);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_DATATYPE, enumPWDatatype.PWBitmap.ToString());
                    m_Xml.WriteStartElement(Consts.CELEMENT_VALUE);

                    // A null bitmap is written as an empty Value, which the reader stores as a
                    // null entry.
                    if(value != null)
                    {
                        MemoryStream stream = new MemoryStream ();
                        BinaryFormatter formatter = new BinaryFormatter ();

                        formatter.Serialize (stream, value);

                        m_Xml.WriteString (FormatString (stream.ToArray ()));
                    }
                    else
                    {
                        m_Xml.WriteString ("");
                    }
                    
                    m_Xml.WriteFullEndElement();
                m_Xml.WriteEndElement();
            }
        }


        public void AddData(string name, long value)
        {
            if (InitializeWriter() == true)
            {
                m_Xml.WriteStartElement(Consts.CELEMENT_DATA);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_NAME, name);
                m_Xml.WriteAttributeString(Consts.CATTRIBUTE_DATATYPE, enumPWDatatype.PWInt64.ToString());
                    m_Xml.WriteStartElement(Consts.CELEMENT_VALUE);
                    // This writes the number as its ToString text; the reader parses it back with
                    // Convert.ToInt64 for PWInt64.
                    m_Xml.WriteString(value.ToString());
                    m_Xml.WriteFullEndElement();
                m_Xml.WriteEndElement();
            }
        }

        /// <summary>
        /// Close all used resources.
        /// </summary>
        public void Close()
        {
            // Close is what completes the document: until then the root element is open and the
            // writer may hold unflushed output.
            Dispose();
        }
    }
}
