/*
 * Tests the main program's Modbus jobs through ProtocolHelper on a temporary device folder:
 * reading the parameter map at start, monitoring a changed value, printing, chart data and the
 * test dialog. The constructor writes parameters.xml, samples.csv and tests.xml into a new folder,
 * points CALRAVIA_DEVICE_FOLDER at it, writes appParams.xml, switches AppAttributes.Protocol to
 * MODBUS and clears the ProtocolHelper instance. Dispose undoes these steps. The AppFolders
 * collection runs these tests one at a time, which the process-wide variable and instance need.
 */
using System;
using System.Collections.Concurrent;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Calravia.ModBusCurve;
using CalraVia.Core.ParametersManagement;
using AppAttributes = CalraVia.GUIDirector.AppAttributes;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using ModbusTestForm = calravia.GUIMaster.ModbusTestForm;
using Xunit;
using WindowUtilities = calravia.GUIMaster.Utilities.GenericUtilities;

namespace CalraVia.Tests
{
    /// <summary>
    /// The Modbus jobs of the main program, through ProtocolHelper as the director holds it, on a
    /// device folder of the stand-in: parameters at start, monitoring, print, chart data, tests.
    /// </summary>
    [Collection("AppFolders")]
    public class ModbusTests : IDisposable
    {
        /// <summary>
        /// {0} is MOT_I's value, written as 12.4 at start and 13.1 during monitoring. MOT_I sits at
        /// a 3xxxx input register address, which the write test expects to be read only.
        /// </summary>
        private const string Map = "<modbus id='MR1' description='Relay'>"
            + "<category id='MOTOR' description='Motor'>"
            + "<parameter id='MOT_IN' address='40001' description='Nominal current (A)' value='16'/>"
            + "<parameter id='MOT_I' address='30001' description='Current (A)' value='{0}'/></category>"
            + "<category id='PROT' description='Protection'>"
            + "<parameter id='PROT_DELAY' address='40011' description='Trip delay (s)' value='5'/></category></modbus>";

        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own folder.
        /// </summary>
        private readonly string _device = Path.Combine(Path.GetTempPath(), "modbus-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Kept so Dispose can put back the caller's folder and protocol.
        /// </summary>
        private readonly string _previousDevice = Environment.GetEnvironmentVariable("CALRAVIA_DEVICE_FOLDER");
        private readonly ManagedProtocolProvider _previousProtocol = AppAttributes.Protocol;

        public ModbusTests()
        {
            string modbus = Path.Combine(_device, "modbus");
            Directory.CreateDirectory(modbus);
            File.WriteAllText(Path.Combine(modbus, "parameters.xml"), string.Format(Map, "12.4"));
            // Three columns; the current chart should keep only t and I, where row 2 has I = 12.4.
            File.WriteAllText(Path.Combine(modbus, "samples.csv"), "t,I,giri\n0,0,0\n1,30,900\n2,12.4,1450\n");
            // T1 writes a holding register, T2 tries to write the read-only MOT_I, and T3 and T4
            // compare MOT_IN's 16 with 16 and with 15.0.
            File.WriteAllText(Path.Combine(modbus, "tests.xml"), "<tests>"
                + "<test id='T1' description='Delay written' parameter='PROT_DELAY' write='7'/>"
                + "<test id='T2' description='Current written' parameter='MOT_I' write='99'/>"
                + "<test id='T3' description='Nominal 16' parameter='MOT_IN' expected='16'/>"
                + "<test id='T4' description='Nominal 15' parameter='MOT_IN' expected='15.0'/></tests>");
            // Names MOT_IN as the nominal current parameter, the source of the 16.0 the chart
            // returns.
            File.WriteAllText(Path.Combine(Path.GetTempPath(), "appParams.xml"), "<appParams><protocol type='modbus'><device>"
                + "<deviceFriendlyName>Relay</deviceFriendlyName><deviceID>MR1</deviceID>"
                + "<nominalCurrentParameter>MOT_IN</nominalCurrentParameter></device></protocol></appParams>");

            Environment.SetEnvironmentVariable("CALRAVIA_DEVICE_FOLDER", _device);
            // The log file is created only once for the process.
            if (LogManager.MyLogger == null)
                LogManager.CreateLogFile();
            AppAttributes.Protocol = ManagedProtocolProvider.MODBUS;
            // Clears the instance so the next GetInstance is built against this folder.
            ResetProtocolHelper();
        }

        public void Dispose()
        {
            // Cleared again so no later test gets a helper tied to the folder deleted below.
            ResetProtocolHelper();
            AppAttributes.Protocol = _previousProtocol;
            GenericUtilities.RemoveAppAttributesFile();
            Environment.SetEnvironmentVariable("CALRAVIA_DEVICE_FOLDER", _previousDevice);
            Directory.Delete(_device, true);
        }

        [Fact]
        public void DeviceParameters_ReadAtStart_Monitored_Printed_AndCharted()
        {
            // ParametersUpdated trees are queued so the test can wait on them with a timeout.
            ProtocolHelper helper = ProtocolHelper.GetInstance();
            BlockingCollection<ParametersTree> updates = new BlockingCollection<ParametersTree>();
            helper.ParametersUpdated += updates.Add;

            // the node list of the device's map, as the visibility dialog and the grid filter get it
            Assert.True(helper.RunInitOperation(null, false));
            // Nodes come depth-first: device, then each category followed by its parameters.
            Assert.Equal(new[] { "MR1", "MOTOR", "MOT_IN", "MOT_I", "PROT", "PROT_DELAY" },
                ModbusUtilities.GetTreeNodeStatus(GenericUtilities.GetModbusNodeList()).Select(s => s.Id));
            // Node 0 is the device, its child 0 MOTOR, and that node's child 1 MOT_I.
            Assert.Equal("Current (A)", GenericUtilities.GetModbusNodeList()[0].Children[0].Children[1].Desc);
            // The tree raised by the initial read carries the file's 12.4.
            Assert.Equal("12.4", ModbusUtilities.GetParameterValues(updates.Take())["MOT_I"]);

            // a value changed on the device while monitoring runs is raised
            helper.StartMonitoring();
            File.WriteAllText(Path.Combine(_device, "modbus", "parameters.xml"), string.Format(Map, "13.1"));
            ParametersTree update;
            bool changed = false;
            // Updates raised before the file changed still carry 12.4, so updates are taken, each
            // within 10 s, until one shows 13.1.
            while (!changed && updates.TryTake(out update, 10000))
                changed = (string)ModbusUtilities.GetParameterValues(update)["MOT_I"] == "13.1";
            helper.StopMonitoring();
            Assert.True(changed, "no update with the new value");

            // every parameter printed with its address and value
            string[] printed = File.ReadAllLines(helper.PrintToFile());
            // Only the parameter lines have four tab-separated fields, which drops any other line
            // of the printout.
            Assert.Equal(new[] { "40001\tMOT_IN\tNominal current (A)\t16", "30001\tMOT_I\tCurrent (A)\t13.1", "40011\tPROT_DELAY\tTrip delay (s)\t5" },
                printed.Where(line => line.Split('\t').Length == 4));

            // the current chart gets the time and the current, and the nominal current's value
            object[] chart = (object[])helper.GetDataForControl(CurveRenderingMode.IimpedenzaETime);
            DataTable samples = (DataTable)chart[0];
            Assert.Equal(new[] { "t", "I" }, samples.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
            // Row 2 of samples.csv; the giri column is not in the table.
            Assert.Equal(12.4, samples.Rows[2]["I"]);
            Assert.Equal(16.0, chart[1]);
        }

        [Fact]
        public void DeviceTests_TheTickedOnesRun_AFailureIsShownFailed()
        {
            Exception failure = null;
            // The form needs an STA thread; any failure is kept and thrown again after the join,
            // which waits at most 30 s.
            Thread thread = new Thread(() =>
            {
                try { RunTests(); }
                catch (Exception ex) { failure = ex; }
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            Assert.True(thread.Join(30000), "the dialog thread did not end");
            if (failure != null)
                throw new Exception("dialog thread", failure);
        }

        private void RunTests()
        {
            // English resources, so the result texts compare against the strings below.
            WindowUtilities.AppLanguage = "en";
            WindowUtilities.InitResourceManager();
            ProtocolManager protocolManager = ProtocolHelper.GetInstance().GetProtocolManagerInstance();
            ModbusTestForm form = new ModbusTestForm();
            form.Init(protocolManager.GetTests(), protocolManager);
            form.Show();
            ListView list = (ListView)form.Controls.Find("testList", true).Single();
            // Unticks T3, so its row keeps empty result cells.
            list.Items[2].Checked = false;
            ((Button)form.Controls.Find("runButton", true).Single()).PerformClick();

            // Each row's texts: description, result and detail.
            string[][] rows = list.Items.Cast<ListViewItem>().Select(item => item.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray()).ToArray();
            Assert.Equal(new[] { "Delay written", "Passed", "PROT_DELAY = 7" }, rows[0]);
            // Writing the 3xxxx address fails with a read-only message.
            Assert.Equal(new[] { "Current written", "Failed", "MOT_I (address 30001) is read only" }, rows[1]);
            Assert.Equal(new[] { "Nominal 16", "", "" }, rows[2]);
            Assert.Equal(new[] { "Nominal 15", "Failed", "MOT_IN = 16, expected 15.0" }, rows[3]);
            // T1's write reached the device's parameters.xml.
            Assert.Contains("value=\"7\"", File.ReadAllText(Path.Combine(_device, "modbus", "parameters.xml")));
            form.UnInit();
        }

        /// <summary>
        /// The facade keeps its manager for the life of the process; each test builds its own.
        /// </summary>
        private static void ResetProtocolHelper()
        {
            // Sets the private static _instance to null, so the next GetInstance builds a new
            // manager.
            typeof(ProtocolHelper).GetField("_instance", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, null);
        }
    }
}
