/*
 * Runs the rules validator end to end. Each test writes a rules file into a fresh temp folder,
 * builds an SVM on it, loads the shared project document and waits on a handle until
 * ValidationPerformed or ErrorCollected fires, since the worker thread's answer can come after
 * Validate returns. Items then picks the validator's own ProjectValidity, owner -100, and the
 * asserts check its messages, item ids, leaves and severities in order. A malformed rules file
 * instead fails in the constructor. Other tests cover custom errors, overall validity and
 * switching language.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// The rules validator, through CalraVia.SVM.SVM as the program builds and calls it: a rules
    /// file on disk, a project document in memory, the result raised by ValidationPerformed.
    /// </summary>
    public class SVMTests
    {
        /// <summary>
        /// Every validation parses this document again. The expected messages below are traced from
        /// its values: user 1 is an admin at level 5, user 2 a user at level 2, and dept holds the
        /// escaped R&amp;amp;D, which the rules compare as R&amp;D.
        /// </summary>
        private const string Project = @"<project>
  <general><name>Plant</name><mode>advanced</mode><optA>1</optA><port>80</port><minPort>1024</minPort><maxPort>65535</maxPort><dept>R&amp;D</dept></general>
  <users>
    <item id='1'><name>anna</name><role>admin</role><level>5</level><lo>1</lo><hi>3</hi><loAdd>0</loAdd><hiAdd>1</hiAdd></item>
    <item id='2'><name>bob</name><role>user</role><level>2</level><lo>1</lo><hi>3</hi><loAdd>0</loAdd><hiAdd>2</hiAdd></item>
  </users>
  <network>
    <item id='1'><ip>192.0.2.10</ip><mask>255.255.255.0</mask><router>192.0.2.1</router><iface>eth0</iface><flag>on</flag></item>
    <item id='2'><ip>198.51.100.5</ip><mask>255.0.255.0</mask><router>198.51.101.1</router><iface>eth1</iface><flag>off</flag></item>
  </network>
  <addresses><tabPage>
    <item id='1'><addr>eth0#1</addr></item>
    <item id='2'><addr>eth9#2</addr></item>
    <item id='3'><addr>eth7</addr></item>
  </tabPage></addresses>
  <modbus>
    <item id='a'><single>0</single><from>5</from><to>7</to></item>
    <item id='b'><single>1</single><from>6</from><to>9</to></item>
  </modbus>
  <extra><addr>21</addr></extra>
</project>";

        /// <summary>
        /// Returns the folder, not the file path, because the SVM constructor takes the folder and
        /// the file name separately. The rules are wrapped in a single rules root element.
        /// </summary>
        private static string WriteRules(string rules)
        {
            // The "N" format gives the Guid as 32 hex digits with no hyphens, so each call gets
            // its own folder and no two tests share a rules file.
            string folder = Path.Combine(Path.GetTempPath(), "svm-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "rules.xml"), "<rules>" + rules + "</rules>");
            return folder;
        }

        private static SVM.SVM Create(string rules, string lang = "en")
        {
            // The rules file is read and checked here, before any Validate.
            // Constructor_FailsOnABadRulesFile relies on this to see a bad file throw from the
            // constructor.
            return new SVM.SVM(WriteRules(rules), "rules.xml", lang, null);
        }

        /// <summary>
        /// Runs one validation and answers the result, or the error that ErrorCollected got.
        /// </summary>
        private static ProjectValidityGroup Validate(SVM.SVM svm, out Exception error)
        {
            // Both handlers set this one event, so the wait ends on either outcome. Whichever
            // variable did not get a value stays null.
            var done = new ManualResetEvent(false);
            ProjectValidityGroup result = null;
            Exception collected = null;
            // Both handlers are subscribed before Validate starts, so an answer that comes very
            // quickly is not lost.
            svm.ValidationPerformed += group => { result = group; done.Set(); };
            svm.ErrorCollected += (sender, ex) => { collected = ex; done.Set(); };
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(Project);
            svm.Validate(doc);
            // The 10-second limit turns a validator that never answers into a failed test rather
            // than a hung run.
            Assert.True(done.WaitOne(10000), "no answer from the validator");
            error = collected;
            return result;
        }

        /// <summary>
        /// When a table is given, it replaces HtLeafDescription. It maps a full leaf path to a list
        /// whose text takes the place of the path in messages: "project/users/role" becomes "Role".
        /// Without a table, messages show the raw path.
        /// </summary>
        private static List<ValidityItem> Items(string rules, Hashtable leafDescriptions = null)
        {
            SVM.SVM svm = Create(rules);
            if (leafDescriptions != null)
                svm.HtLeafDescription = leafDescriptions;
            Exception error;
            ProjectValidityGroup group = Validate(svm, out error);
            Assert.Null(error);
            // Single throws if the group has no entry for owner -100, or more than one, so the
            // test fails there as well.
            return group.GetProjectValidityList().Single(pv => pv.OwnerId == -100).Items;
        }

        private static string[] Messages(List<ValidityItem> items)
        {
            // The descriptions keep the validator's order, so each assert checks both the text of
            // the findings and their order.
            return items.Select(i => i.ItemValidityDescription).ToArray();
        }

        [Fact]
        public void Equality_ReportsDifferentValuesWithTheirDescriptions()
        {
            // Traced: user 2 has role user rather than admin, so one error. Dept is R&D, as the
            // rule's unescaped value expects, so no message. Mode equals advanced, so the
            // inequality rule warns.
            var items = Items(@"
<rule name='equality' severity='error'><slaveLeaf dataSource='project/users' leaf='role'/><value>admin</value></rule>
<rule name='equality' severity='error'><slaveLeaf leaf='project/general/dept'/><value>R&amp;D</value></rule>
<rule name='inequality' severity='warning'><slaveLeaf leaf='project/general/mode'/><value>advanced</value><wrongLeaf leaf='project/general/name'/></rule>",
                new Hashtable { { "project/users/role", new List<string> { "Role" } } });

            // The first message uses the description "Role" from the table. The second has no
            // table entry and shows the path.
            Assert.Equal(new[] { "Role must be admin, it is user.", "project/general/mode must not be advanced." }, Messages(items));
            // A rule with a dataSource reports the id attribute of the failing item, here bob's
            // item.
            Assert.Equal("2", items[0].ItemId);
            Assert.Equal(Severity.Error, items[0].Severity);
            // The reported leaf is the dataSource joined with the rule's leaf attribute.
            Assert.Equal("project/users/role", items[0].Leaf);
            Assert.Equal(Severity.Warning, items[1].Severity);
            // The inequality rule names project/general/mode in its message but reports its
            // wrongLeaf path as Leaf.
            Assert.Equal("project/general/name", items[1].Leaf);
        }

        [Fact]
        public void Ranges_ReportValuesOutsideTheirBounds()
        {
            // Traced per rule. Inclusion 1..4: level 5 fails and level 2 passes. Exclusion
            // 0..1023: port 80 lies inside, so it warns. Inrange lo..hi: 5 is outside 1..3.
            // Outofrange 1024..65535: 80 lies outside, so no message. Complexinrange adds the
            // addenda: user 1 gets 1+0..3+1 = 1..4, so 5 fails; user 2 gets 1..3+2 = 1..5, so 2
            // passes.
            var items = Items(@"
<rule name='inclusion' severity='error'><leaf dataSource='project/users' leaf='level'/><lower>1</lower><upper>4</upper></rule>
<rule name='exclusion' severity='warning'><leaf leaf='project/general/port'/><lower>0</lower><upper>1023</upper></rule>
<rule name='inrange' severity='error'><slaveLeaf dataSource='project/users' leaf='level'/><masterLeafLowerBound dataSource='project/users' leaf='lo'/><masterLeafUpperBound dataSource='project/users' leaf='hi'/></rule>
<rule name='outofrange' severity='error'><slaveLeaf leaf='project/general/port'/><masterLeafLowerBound leaf='project/general/minPort'/><masterLeafUpperBound leaf='project/general/maxPort'/></rule>
<rule name='complexinrange' severity='error'><slaveLeaf dataSource='project/users' leaf='level'/><masterLeafLowerBound dataSource='project/users' leaf='lo'/><masterLeafUpperBound dataSource='project/users' leaf='hi'/><masterLeafLowerBoundAddendum dataSource='project/users' leaf='loAdd'/><masterLeafUpperBoundAddendum dataSource='project/users' leaf='hiAdd'/></rule>");

            Assert.Equal(new[]
            {
                "The value 5 of project/users/level must be between 1 and 4.",
                "The value 80 of project/general/port must not be between 0 and 1023.",
                "The value 5 of project/users/level must be between 1 and 3.",
                "The value 5 of project/users/level must be between 1 and 4."
            }, Messages(items));
            // The exclusion rule reads a single leaf with no dataSource, so its ItemId is null.
            // The others point to user 1.
            Assert.Equal(new[] { "1", null, "1", "1" }, items.Select(i => i.ItemId));
        }

        [Fact]
        public void Numerosity_CountsNodesAndValues()
        {
            // Traced. There are 2 ips against a minimum of 3. There are 2 names against a maximum
            // of 2, which passes, so the count itself is allowed. There is 1 admin where 2 are
            // required. There is 1 R&D where at most 0 are allowed. The dynamic rules count each
            // distinct value on its own: anna and bob occur once each, within 1. Flag values on
            // and off occur once each, below 2, so each gets a message.
            var items = Items(@"
<rule name='minimum' severity='error'><leaf dataSource='project/network' leaf='ip'/><count>3</count></rule>
<rule name='maximum' severity='error' messageKey='SVM.Messages.Maximum'><leaf dataSource='project/users' leaf='name'/><count>2</count></rule>
<rule name='minimum_with_value' severity='warning'><leaf dataSource='project/users' leaf='role'/><count>2</count><value>admin</value></rule>
<rule name='maximum_with_value' severity='warning'><leaf leaf='project/general/dept'/><count>0</count><value>R&amp;D</value></rule>
<rule name='dynamicmaximum_with_value' severity='error'><leaf dataSource='project/users' leaf='name'/><count>1</count></rule>
<rule name='dynamicminimum_with_value' severity='error'><leaf dataSource='project/network' leaf='flag'/><count>2</count></rule>");

            // The maximum rule with messageKey adds nothing, so there is no expected message
            // showing what that key does.
            Assert.Equal(new[]
            {
                "project/network/ip must occur at least 3 times, it occurs 2 times.",
                "project/users/role must have the value admin at least 2 times, it has it 1 times.",
                "project/general/dept must have the value R&D at most 0 times, it has it 1 times.",
                "The value on of project/network/flag must occur at least 2 times, it occurs 1 times.",
                "The value off of project/network/flag must occur at least 2 times, it occurs 1 times."
            }, Messages(items));
        }

        [Fact]
        public void Dependencies_FindLeavesInsideTheirItems()
        {
            // Traced. Every network item has a router, so the dependency passes. Both items carry
            // ip and mask, and the list expects the conflict message once. For the inverse
            // dependency, optA is present and optB is absent. OptC is absent, so the inverse
            // conflict passes. Leaves missing from the document do not raise errors.
            var items = Items(@"
<rule name='dependency' severity='error'><masterLeaf dataSource='project/network' leaf='ip'/><slaveLeaf dataSource='project/network' leaf='router'/></rule>
<rule name='conflict' severity='error'><masterLeaf dataSource='project/network' leaf='ip'/><slaveLeaf dataSource='project/network' leaf='mask'/></rule>
<rule name='inversedependency' severity='error'><masterLeaf leaf='project/general/optB'/><slaveLeaf leaf='project/general/optA'/></rule>
<rule name='inverseconflict' severity='error'><masterLeaf dataSource='project/network' leaf='iface'/><slaveLeaf leaf='project/general/optC'/></rule>");

            // The inverse dependency message reads from the master's side: the absent optB is
            // required by the present optA.
            Assert.Equal(new[]
            {
                "project/network/mask and project/network/ip cannot both be present.",
                "project/general/optB is required when project/general/optA is present."
            }, Messages(items));
        }

        [Fact]
        public void ValueDependenciesAndExistOnValue_FollowTheMasterValue()
        {
            // Traced. The admin has level 5, as required. The user's level 2 is not 9. The user is
            // named bob, which the conflict forbids. Flag on requires extra/addr, which is
            // present. Mode advanced forbids extra/addr, which is present.
            var items = Items(@"
<rule name='valuedependency' severity='error'><masterLeaf dataSource='project/users' leaf='role'/><slaveLeaf dataSource='project/users' leaf='level'/><masterLeafValue>admin</masterLeafValue><slaveLeafValue>5</slaveLeafValue></rule>
<rule name='valuedependency' severity='error'><masterLeaf dataSource='project/users' leaf='role'/><slaveLeaf dataSource='project/users' leaf='level'/><masterLeafValue>user</masterLeafValue><slaveLeafValue>9</slaveLeafValue></rule>
<rule name='valueconflict' severity='error'><masterLeaf dataSource='project/users' leaf='role'/><slaveLeaf dataSource='project/users' leaf='name'/><masterLeafValue>user</masterLeafValue><slaveLeafValue>bob</slaveLeafValue></rule>
<rule name='existonvalue' severity='error'><masterLeaf dataSource='project/network' leaf='flag'/><slaveLeaf leaf='project/extra/addr'/><masterLeafValue>on</masterLeafValue></rule>
<rule name='notexistonvalue' severity='error'><masterLeaf leaf='project/general/mode'/><slaveLeaf leaf='project/extra/addr'/><masterLeafValue>advanced</masterLeafValue></rule>");

            Assert.Equal(new[]
            {
                "project/users/level must be 9 when project/users/role is user.",
                "project/users/name must not be bob when project/users/role is user.",
                "project/extra/addr must not be present when project/general/mode is advanced."
            }, Messages(items));
        }

        [Fact]
        public void DynamicValues_CompareSlicedValuesWithTheMasterList()
        {
            // The masters' iface values form the list eth0;eth1. end='4' cuts each address to its
            // first four characters, so eth0#1 becomes eth0, which is in the list, and item 1
            // never appears. Each of the three expected messages names the iface list, not user
            // names, so the third rule contributes none.
            var items = Items(@"
<rule name='dynamicvaluedependency' severity='error'><masterLeaf dataSource='project/network' leaf='iface'/><slaveLeaf dataSource='project/addresses' useTab='true' leaf='addr' end='4'/></rule>
<rule name='dynamicopenaddressdependency' severity='warning'><interfacesLeaf dataSource='project/network' leaf='iface'/><addressesLeaf dataSource='project/addresses' useTab='true' leaf='addr' end='4'/></rule>
<rule name='dynamicvalueconflict' severity='error'><masterLeaf dataSource='project/users' leaf='name'/><slaveLeaf dataSource='project/addresses' useTab='true' leaf='addr' subFromEnd='true' end='6'/></rule>");

            Assert.Equal(new[]
            {
                "The value eth9 of project/addresses/addr must be one of: eth0;eth1",
                "The value eth7 of project/addresses/addr must be one of: eth0;eth1",
                "The value eth9 of project/addresses/addr must be one of: eth0;eth1"
            }, Messages(items));
            // The ids follow the failing address items: eth9 is item 2 and eth7 is item 3.
            Assert.Equal(new[] { "2", "3", "2" }, items.Select(i => i.ItemId));
        }

        [Fact]
        public void Addresses_SubnetNetmaskAndOverlap()
        {
            var items = Items(@"
<rule name='subnetmaskcheck' severity='error'><ipAddress dataSource='project/network' leaf='ip'/><subnetMask dataSource='project/network' leaf='mask'/><routerAddress dataSource='project/network' leaf='router'/></rule>
<rule name='netmask' severity='error'><leaf dataSource='project/network' leaf='mask'/></rule>
<rule name='addressesoverlap' severity='warning'>
  <range dataSource='project/modbus' lowerBound='from' upperBound='to' isSingle='single'/>
  <last dataSource='project/modbus' leaf='to'/>
  <single leaf='project/extra/addr'/>
  <wrongLeaf leaf='project/extra/addr'/>
</rule>");

            // Overlap messages come one per address used more than once, in ascending order. Both
            // 6 and 7 fall in item a's span 5..7, while 21 from the single leaf appears once and
            // gets no message.
            Assert.Equal(new[]
            {
                "project/network/ip 198.51.100.5 and project/network/router 198.51.101.1 are not in the same subnet of project/network/mask 255.0.255.0.",
                "The value 255.0.255.0 of project/network/mask is not a valid netmask.",
                "The address 6 is used more than once.",
                "The address 7 is used more than once."
            }, Messages(items));
            // Only the two address checks carry an item id. Both point to network item 2.
            Assert.Equal(new[] { "2", "2" }, items.Take(2).Select(i => i.ItemId));
            Assert.All(items.Skip(2), i => Assert.Equal(Severity.Warning, i.Severity));
            // Every overlap finding reports the wrongLeaf path, whatever entry the address came
            // from.
            Assert.All(items.Skip(2), i => Assert.Equal("project/extra/addr", i.Leaf));
        }

        [Fact]
        public void ErrorDuringValidation_WithoutErrorCollected_LeavesTheProcessRunning()
        {
            // An exception escaping the worker thread ends the process, and the test run with it.
            var escaped = new ManualResetEvent(false);
            // The handler only signals. The test decides from the signal whether anything escaped.
            UnhandledExceptionEventHandler watch = (sender, e) => escaped.Set();
            // The handler is added to the whole AppDomain, so it is removed in finally to keep it
            // from seeing other tests' failures.
            AppDomain.CurrentDomain.UnhandledException += watch;
            try
            {
                // The name Plant is not a number, so this inrange rule makes validation throw, as
                // ErrorDuringValidation_ReachesErrorCollected shows. Here no ErrorCollected
                // handler is subscribed.
                SVM.SVM svm = Create("<rule name='inrange' severity='error'><slaveLeaf leaf='project/general/name'/><masterLeafLowerBound leaf='project/general/minPort'/><masterLeafUpperBound leaf='project/general/maxPort'/></rule>");
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(Project);
                svm.Validate(doc);
                // The test passes only if nothing escapes within one second after Validate.
                Assert.False(escaped.WaitOne(1000), "the validation error escaped the worker thread");
            }
            finally
            {
                AppDomain.CurrentDomain.UnhandledException -= watch;
            }
        }

        [Fact]
        public void Constructor_FailsOnABadRulesFile()
        {
            // The temp folder is expected to hold no rules.xml. The message names the full path,
            // so removing the temp folder prefix leaves only the file name to compare.
            Assert.Equal("The rules file rules.xml was not found.",
                Assert.Throws<BTException>(() => new SVM.SVM(Path.GetTempPath(), "rules.xml", "en", null)).Message.Replace(Path.GetTempPath(), ""));
            // An unknown rule name is rejected when the file is read, before any document is seen.
            Assert.Equal("The rule name sameness is not valid.",
                Assert.Throws<BTException>(() => Create("<rule name='sameness' severity='error'/>")).Message);
            // A rule missing its severity attribute fails the same way.
            Assert.Equal("The rule attribute severity is mandatory.",
                Assert.Throws<BTException>(() => Create("<rule name='minimum'><leaf leaf='project/a'/><count>1</count></rule>")).Message);
            // A bound that does not parse as an integer fails, and the message names the element,
            // here upper.
            Assert.Equal("An integer value is required: upper",
                Assert.Throws<BTException>(() => Create("<rule name='inclusion' severity='error'><leaf leaf='project/a'/><lower>1</lower><upper>x</upper></rule>")).Message);
        }

        [Fact]
        public void ErrorDuringValidation_ReachesErrorCollected()
        {
            Exception error;
            // The same inrange rule as in the test above, now with ErrorCollected subscribed
            // inside Validate.
            ProjectValidityGroup group = Validate(Create(
                "<rule name='inrange' severity='error'><slaveLeaf leaf='project/general/name'/><masterLeafLowerBound leaf='project/general/minPort'/><masterLeafUpperBound leaf='project/general/maxPort'/></rule>"), out error);

            // On failure ValidationPerformed does not fire, so no group is set. The message gives
            // the leaf and its text value.
            Assert.Null(group);
            Assert.IsType<BTException>(error);
            Assert.Equal("project/general/name: the value Plant is not a number.", error.Message);
        }

        [Fact]
        public void CustomErrors_DecideWhetherTheProjectIsValid()
        {
            // Mode is advanced, not basic, so this rule yields a warning. IsProjectValid still
            // returns true, because a warning alone leaves the project valid.
            SVM.SVM svm = Create("<rule name='equality' severity='warning'><slaveLeaf leaf='project/general/mode'/><value>basic</value></rule>");
            Exception error;
            Validate(svm, out error);
            Assert.True(svm.IsProjectValid());

            ProjectValidity custom = new ProjectValidity { OwnerId = 7 };
            custom.Add(new ValidityItem { Severity = Severity.Error, ItemValidityDescription = "broken" });
            // The custom error counts at once, without another Validate.
            svm.SetCustomErrors(custom);
            Assert.False(svm.IsProjectValid());

            // A second call with the same OwnerId and no items makes the project valid again, so
            // the earlier error no longer counts.
            svm.SetCustomErrors(new ProjectValidity { OwnerId = 7 });
            Assert.True(svm.IsProjectValid());
        }

        [Fact]
        public void ChangeLanguage_TranslatesTheMessages()
        {
            SVM.SVM svm = Create("<rule name='equality' severity='error'><slaveLeaf leaf='project/general/mode'/><value>basic</value></rule>");
            // The language and the leaf descriptions change before Validate, so the messages come
            // out in Italian with "Modo" in place of the path.
            svm.ChangeLanguage("it", null, new Hashtable { { "project/general/mode", new List<string> { "Modo" } } });
            Exception error;
            ProjectValidityGroup group = Validate(svm, out error);

            Assert.Equal("Modo deve valere basic, vale advanced.", group.GetProjectValidityList()[0].Items[0].ItemValidityDescription);
        }
    }
}
