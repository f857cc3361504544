/*
 * Static helpers for the harness. They load a file into memory, read a whole XML file or one node
 * of it as text, and convert between hex strings, byte arrays, decimal strings and UTF-16 text.
 * They also list serial port names and deserialize XML configuration files into pelsario or
 * FWValidation objects. The methods share no state and can be called in any order. StreamFromFile
 * and the XML string readers report failure by returning null or empty strings, while the hex
 * parsers and the two XmlSerializer readers let exceptions reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using Nit.Pelsario.Comm.Core;
using System.IO.Ports;
using System.Globalization;

namespace Nit.Pelsario.Harness
{
    public class Common
    {
        /// <summary>
        /// Separator put before the values appended to a log line.
        /// </summary>
        public const string Sp = " ";

        /// <summary>
        /// Reads the whole file into one byte array and copies it into a new MemoryStream rewound
        /// to position 0, so the caller gets an in-memory copy while the file is already closed; a
        /// null or empty path, or any open or read failure, gives null.
        /// </summary>
        public static MemoryStream StreamFromFile(string filePath)
        {
            if (string.IsNullOrEmpty(filePath)) return null;

            FileStream fileStream = null;

            try
            {
                // Apriamo l'eventuale file passato come parametro
                MemoryStream memStream = new MemoryStream();
                // Carichiamo lo stream
                fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read);
                Byte[] readBuffer = new Byte[fileStream.Length];

                if (fileStream != null)
                {
                    fileStream.Position = 0;
                    int readBytes = 0;
                    int offset = 0;
                    int toRead = (int)fileStream.Length;
                    // Read may return fewer bytes than requested, so the loop accumulates offset;
                    // for a 10-byte file read as 6 then 4 bytes, offset goes 6, 10, the next
                    // request is for 0 bytes, Read returns 0 and the loop stops.
                    while ((readBytes = fileStream.Read(readBuffer, offset, toRead - offset)) > 0)
                        offset += readBytes;

                    memStream.Write(readBuffer, 0, toRead);
                    fileStream.Flush();
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;

                    // Rewinding here lets the caller read from the first byte without seeking.
                    memStream.Position = 0;
                }
                return memStream;
            }

            catch (Exception)
            {
                return null;
            }
            finally
            {
                // Only an exception thrown after the file was opened leaves fileStream non-null,
                // because the success path sets it to null; this closes the handle in that case.
                if (fileStream != null)
                {
                    fileStream.Flush();
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;
                }
            }
        }

        // Metodo che dato un nome di file e il nome di un nodo xml restituisce un stringa contenente il nodo specificato
        public static string XmlNodeFromFile(string filePath, string nodeName, out string innerText)
        {
            string xmlNode = string.Empty;
            innerText = string.Empty;

            // A missing file gives empty strings for both the return value and innerText, the same
            // result as a node that is not found or a file that fails to load.
            if (!(System.IO.File.Exists(filePath)))
                return xmlNode;

            XmlDocument xmlDoc = new XmlDocument();
            // With no resolver, loading does not fetch external DTDs or entities referenced by the
            // file.
            xmlDoc.XmlResolver = null;

            try
            {
                xmlDoc.Load(filePath);
                // The XPath selects the first element with this name at any depth in document
                // order; a name that is not valid XPath throws and is swallowed below, leaving
                // empty strings.
                XmlNode node = xmlDoc.SelectSingleNode("//child:: " + nodeName);

                if (node != null)
                {
                    xmlNode = node.OuterXml;
                    innerText = node.InnerText;
                }
            }

            catch (Exception)
            {
            }
            return xmlNode;
        }

        // Metodo che dato un nome di file restituisce una stringa contenente l'intero documento xml
        public static string XmlStringFromFile(string filePath)
        {
            string fileContent = string.Empty;

            if (!(System.IO.File.Exists(filePath)))
                return fileContent;

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.XmlResolver = null;

            try
            {
                // The result is the document as re-serialized by XmlDocument, not the raw file
                // text, so insignificant whitespace between elements is dropped and malformed XML
                // yields an empty string.
                xmlDoc.Load(filePath);
                fileContent = xmlDoc.OuterXml;
            }
            catch (Exception)
            {
                fileContent = string.Empty;
            }

            return fileContent;
        }

        /// <summary>
        /// Parses the text as hexadecimal and returns it in decimal: "1F" gives "31", "FFFFFFFF"
        /// gives "-1"; null or empty gives "0", and non-hex text or more than eight digits throws.
        /// </summary>
        public static string GetIntFromHex(string hexString)
        {
            if (string.IsNullOrEmpty(hexString)) return "0";

            int result = int.Parse(hexString, NumberStyles.HexNumber);

            return result.ToString();
        }

        /// <summary>
        /// Two uppercase hex digits per byte with no separator: { 0x0A, 0xFF } gives "0AFF".
        /// </summary>
        public static string GetBytesToHexString(byte[] bytes)
        {
            StringBuilder builder = new StringBuilder(bytes.Length);
            for (int i = 0; i < bytes.Length; i++)
            {
                builder.Append(bytes[i].ToString("X2"));
            }
            return builder.ToString();
        }

        #region Encoding and Decoding Methods

        /// <summary>
        /// UTF-16 little-endian without a byte order mark, two bytes per character: "A" gives {
        /// 0x41, 0x00 }.
        /// </summary>
        public static byte[] GetByteLittleEndianFromMessage(string message)
        {
            byte[] result = Encoding.Unicode.GetBytes(message);

            return result;
        }

        /// <summary>
        /// Same as above but big-endian: "A" gives { 0x00, 0x41 }.
        /// </summary>
        public static byte[] GetByteBigEndianFromMessage(string message)
        {
            byte[] result = Encoding.BigEndianUnicode.GetBytes(message);

            return result;
        }

        /// <summary>
        /// Decodes exactly like GetLittleEndianMessageStringFromByte.
        /// </summary>
        public static string GetMessageStringFromByte(byte[] byteArray)
        {
            string message = Encoding.Unicode.GetString(byteArray);

            return message;
        }

        public static string GetLittleEndianMessageStringFromByte(byte[] byteArray)
        {
            string message = Encoding.Unicode.GetString(byteArray);

            return message;
        }

        public static string GetBigEndianMessageStringFromByte(byte[] byteArray)
        {
            string message = Encoding.BigEndianUnicode.GetString(byteArray);

            return message;
        }

        // Decodifica una stringa contentente l'hex di una stringa in una stringa
        public static string GetMessageStringFromByteString(string byteString, char[] separator)
        {
            // Tokens are decimal byte values read as UTF-16 little-endian: "65 0" split on ' '
            // gives { 65, 0 } and so "A".
            if (string.IsNullOrEmpty(byteString)) return string.Empty;
            // Otteniamo un array di stringhe dalla stringa passata come parametro
            string[] stringArray = null;
            
            // A null separator returns the input unchanged, without decoding.
            if (separator != null)
                stringArray = byteString.Split(separator, StringSplitOptions.RemoveEmptyEntries);
            else return byteString;

            byte[] byteArray = new byte[stringArray.Length];

            for (int position = 0; position < stringArray.Length;
                 position++)
            {
                if (string.IsNullOrEmpty(stringArray[position])) continue;

                // Convert.ToByte reads each token as decimal, not hex; a token outside 0 to 255 or
                // not numeric throws.
                byteArray.SetValue(Convert.ToByte(stringArray[position]), position);
            }

            // Convertiamo i singoli byte nell'array di byte nella stringa equivalente
            // Che verrà poi visualizzata
            string resultString = Encoding.Unicode.GetString(byteArray);

            return resultString;
        }

        #endregion Encoding and Decoding Methods

        // Metodo statico che restituisce la lista delle porte aperte
        static public List<string> GetAviableSerialPort()
        {
            List<string> resultList = new List<string>();
            string currentPort;
            // The list keeps the order in which GetPortNames returns the names.
            string[] ports = SerialPort.GetPortNames();
            for (int i = 0; i < ports.Length; i++)
            {
                currentPort = ports[i];
                resultList.Add(currentPort);
            }
            return resultList;
        }

        /// <summary>
        /// True only for non-null text of even length made of hex digits in either case; the empty
        /// string passes.
        /// </summary>
        public static bool IsHexString(string s)
        {
            if (s == null)
                return false;
            if (s.Length % 2 != 0)
                return false;
            for (int i = 0; i < s.Length; i++)
                if ("0123456789abcdefABCDEF".IndexOf(s[i]) < 0)
                    return false;
            return true;
        }

        /// <summary>
        /// Turns each pair of hex digits into one byte and throws ArgumentException for text that
        /// fails IsHexString; an empty string gives an empty array.
        /// </summary>
        public static byte[] StringToBytes(string s)
        {
            if (!IsHexString(s))
                throw new ArgumentException("Invalid hex characters", "s");
            byte[] b = new byte[s.Length / 2];
            string low = s.ToLower(CultureInfo.CurrentCulture);
            for (int i = 0; i < s.Length; i += 2)
            {
                // The first digit becomes the high nibble and the second is ORed into the low
                // nibble: "1f" gives 1 << 4 | 15 = 0x1F.
                b[i / 2] = (byte)("0123456789abcdef".IndexOf(low[i]));
                b[i / 2] <<= 4;
                b[i / 2] |= (byte)("0123456789abcdef".IndexOf(low[i + 1]));
            }
            return b;
        }

        /// <summary>
        /// Deserializes the file into a pelsario object with its device, firmware and upgrade
        /// sections; the reader is disposed whether deserialization succeeds or fails.
        /// </summary>
        public static pelsario parseXML(String filePath)
        {

                try
                {
                    // The root element must be "pelsario" with no namespace; any read or format
                    // error reaches the caller.
                    System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(pelsario));
                    using (StreamReader reader = new StreamReader(filePath))
                    {
                        return (pelsario)serializer.Deserialize(reader);
                    }
                }
                catch (Exception ex)
                {
                    throw ex;
                }

        }

        /// <summary>
        /// Deserializes the file into an FWValidation object with XmlSerializer; read and format
        /// errors are rethrown to the caller.
        /// </summary>
        public static FWValidation parseXMLValidation(String filePath)
        {

                try
                {
                    System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(FWValidation));
                    using (StreamReader reader = new StreamReader(filePath))
                    {
                        // Effettuiamo la deserializzazione
                        return (FWValidation)serializer.Deserialize(reader);
                    }
                }
                catch (Exception ex)
                {
                    throw ex;
                }
        }
    }
}
