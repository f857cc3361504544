// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice, its Modbus registers in ModbusDevice.cs).
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Xml;
using CalraVia.Core.ParametersManagement;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using FolderDevice;

namespace CalraVia.Protocol.ProtocolManager
{
    /// <summary>
    /// The requests of a Modbus session: the device's parameters with their values, its samples,
    /// its tests and their run, and the log of the requests.
    /// </summary>
    public partial class ProtocolManager
    {
        private const string ModbusLogName = "modbus.log";

        private readonly ModbusDevice _modbusDevice = new ModbusDevice();

        /// <summary>
        /// The parameters of the device as a tree of one root, the device, holding its categories,
        /// each holding its parameters (linked to a ModbusParameter with address and value).
        /// </summary>
        public ParametersTree ReadParameters()
        {
            XmlElement device = _modbusDevice.ReadMap().DocumentElement;
            GenericTreeItem root = Node(new TreeLinkedItem { Id = device.GetAttribute("id") }, device);
            foreach (XmlElement category in device.SelectNodes("category"))
            {
                GenericTreeItem categoryNode = Node(new TreeLinkedItem { Id = category.GetAttribute("id") }, category);
                foreach (XmlElement parameter in category.SelectNodes("parameter"))
                {
                    categoryNode.Children.Add(Node(new ModbusParameter
                    {
                        Id = parameter.GetAttribute("id"),
                        Address = parameter.GetAttribute("address"),
                        Value = parameter.GetAttribute("value")
                    }, parameter));
                }
                root.Children.Add(categoryNode);
            }

            ParametersTree tree = new ParametersTree();
            tree.NodesTreeWithCategoriesAndParameters.Add(root);
            return tree;
        }

        /// <summary>
        /// The samples the device has logged: the time, then a column for each quantity.
        /// </summary>
        public DataTable ReadSamples()
        {
            return _modbusDevice.ReadSamples();
        }

        /// <summary>
        /// The tests the device offers.
        /// </summary>
        public Tests GetTests()
        {
            Tests tests = new Tests();
            foreach (XmlElement test in _modbusDevice.ReadTests().DocumentElement.SelectNodes("test"))
            {
                tests.Add(new Test
                {
                    Id = test.GetAttribute("id"),
                    Description = test.GetAttribute("description"),
                    ParameterId = test.GetAttribute("parameter"),
                    WriteValue = test.HasAttribute("write") ? test.GetAttribute("write") : null,
                    ExpectedValue = test.HasAttribute("expected") ? test.GetAttribute("expected") : null
                });
            }
            return tests;
        }

        /// <summary>
        /// Writes the test's value (if any), reads the parameter back and compares it with the
        /// value expected (numbers as numbers). A request the device refuses fails the test.
        /// </summary>
        public TestResult RunTest(Test test)
        {
            try
            {
                if (test.WriteValue != null)
                {
                    _modbusDevice.Write(test.ParameterId, test.WriteValue);
                }

                string read = _modbusDevice.Read(test.ParameterId);
                string expected = test.ExpectedValue ?? test.WriteValue;
                string detail = string.Format("{0} = {1}", test.ParameterId, read);
                if (expected == null || SameValue(read, expected))
                {
                    return new TestResult(true, detail);
                }
                return new TestResult(false, string.Format("{0}, expected {1}", detail, expected));
            }
            catch (Exception ex)
            {
                return new TestResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Logs each request to the device in modbus.log of the log folder, or stops logging.
        /// </summary>
        public void ActivateLogging(bool active, string logFolder)
        {
            if (active)
            {
                Directory.CreateDirectory(logFolder);
            }
            _modbusDevice.LogFile = active ? Path.Combine(logFolder, ModbusLogName) : null;
        }

        private static GenericTreeItem Node(TreeLinkedItem linkedItem, XmlElement element)
        {
            return new GenericTreeItem { LinkedItem = linkedItem, Desc = element.GetAttribute("description") };
        }

        private static bool SameValue(string read, string expected)
        {
            double readNumber, expectedNumber;
            if (double.TryParse(read, NumberStyles.Float, CultureInfo.InvariantCulture, out readNumber)
                && double.TryParse(expected, NumberStyles.Float, CultureInfo.InvariantCulture, out expectedNumber))
            {
                return readNumber == expectedNumber;
            }
            return read == expected;
        }
    }
}
