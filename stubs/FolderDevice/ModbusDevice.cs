// Stand-in for a Modbus device of the main program (reached over a serial line or TCP by the
// protocol manager library): the subfolder modbus of the device folder (Device.cs). Layout:
//   modbus/parameters.xml  the register map: <modbus id="..." description="..."> holding
//                          <category id="..." description="..."> elements, each holding
//                          <parameter id="..." address="..." description="..." value="..."/>;
//                          a register's content is its value, read again at each request (so a
//                          value edited there is what the next read returns)
//   modbus/samples.csv     the samples the device has logged, for the chart: a line of column
//                          names, then a line of numbers for each sample (comma separated, '.'
//                          decimals); the first column is the time
//   modbus/tests.xml       the tests the device offers: <tests> holding <test id="..."
//                          description="..." parameter="..." write="..." expected="..."/> (write
//                          and expected optional)
// Addresses follow the Modbus tables: 0xxxx coils and 4xxxx holding registers can be written,
// 1xxxx discrete inputs and 3xxxx input registers are read only.
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;

namespace FolderDevice
{
    /// <summary>
    /// The Modbus registers of the device folder: the map, a register read or written, the samples
    /// and the tests. A request the device cannot answer throws; with a log file, each request is
    /// written to it.
    /// </summary>
    public class ModbusDevice
    {
        private const string ModbusFolder = "modbus";
        private const string MapName = "parameters.xml";
        private const string SamplesName = "samples.csv";
        private const string TestsName = "tests.xml";

        private static readonly object _logLock = new object();

        private readonly string _folder;

        public ModbusDevice()
        {
            _folder = Path.Combine(new Device().Root, ModbusFolder);
        }

        /// <summary>
        /// The file each request is logged to; null logs nothing.
        /// </summary>
        public string LogFile { get; set; }

        /// <summary>
        /// The register map with the current values.
        /// </summary>
        public XmlDocument ReadMap()
        {
            XmlDocument map = Load(MapName);
            Log("read the register map: {0} parameters", map.SelectNodes("//parameter").Count);
            return map;
        }

        public string Read(string id)
        {
            string value = Parameter(Load(MapName), id).GetAttribute("value");
            Log("read {0} = {1}", id, value);
            return value;
        }

        /// <summary>
        /// Writes the register of the parameter; a discrete input or input register refuses it.
        /// </summary>
        public void Write(string id, string value)
        {
            XmlDocument map = Load(MapName);
            XmlElement parameter = Parameter(map, id);
            string address = parameter.GetAttribute("address");
            if (address.StartsWith("1") || address.StartsWith("3"))
            {
                throw new InvalidOperationException(string.Format("{0} (address {1}) is read only", id, address));
            }

            parameter.SetAttribute("value", value);
            map.Save(Path.Combine(_folder, MapName));
            Log("wrote {0} = {1}", id, value);
        }

        /// <summary>
        /// The samples, one column of numbers by name of the header.
        /// </summary>
        public DataTable ReadSamples()
        {
            string[] lines = File.ReadAllLines(Existing(SamplesName)).Where(l => l.Trim().Length > 0).ToArray();
            DataTable samples = new DataTable("samples");
            foreach (string name in lines[0].Split(','))
            {
                samples.Columns.Add(name.Trim(), typeof(double));
            }
            foreach (string line in lines.Skip(1))
            {
                samples.Rows.Add(line.Split(',').Select(v => (object)double.Parse(v.Trim(), CultureInfo.InvariantCulture)).ToArray());
            }

            Log("read {0} samples", samples.Rows.Count);
            return samples;
        }

        public XmlDocument ReadTests()
        {
            return Load(TestsName);
        }

        private string Existing(string name)
        {
            string path = Path.Combine(_folder, name);
            if (!File.Exists(path))
            {
                throw new FileNotFoundException(string.Format("The device has no {0}/{1} ({2})", ModbusFolder, name, path), path);
            }
            return path;
        }

        private XmlDocument Load(string name)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Existing(name));
            return doc;
        }

        private static XmlElement Parameter(XmlDocument map, string id)
        {
            XmlElement parameter = map.DocumentElement.SelectNodes("category/parameter").Cast<XmlElement>().FirstOrDefault(p => p.GetAttribute("id") == id);
            if (parameter == null)
            {
                throw new ArgumentException(string.Format("The device has no parameter {0}", id));
            }
            return parameter;
        }

        private void Log(string format, params object[] args)
        {
            string file = LogFile;
            if (file == null)
            {
                return;
            }

            lock (_logLock)
            {
                File.AppendAllText(file, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") + string.Format(format, args) + Environment.NewLine);
            }
        }
    }
}
