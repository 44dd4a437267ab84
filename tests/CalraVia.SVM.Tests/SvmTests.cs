/*
 * Tests the SVM validation engine. Each test writes rule XML files into its own temp folder,
 * builds an SVM over them, validates project XML, and inspects the ProjectValidityGroup the engine
 * reports. Validation completes asynchronously: Run subscribes to the result and error events,
 * starts the validation and waits, and ValidateOne narrows the result to the single-project items.
 * Several tests validate the same SVM repeatedly, to show that partial revalidation keeps
 * untouched items and that a full run clears them. The multi-project test adds a plant document
 * and cross-project rules, and queries items by owner ids -100, -101 and -102.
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
using CalraVia.SVM;
using CalraVia.SVM.Model;
using Xunit;

public class SvmTests
{
    /// <summary>
    /// Gives each test instance a fresh folder; xUnit creates one instance per test, so rule files
    /// never collide between tests.
    /// </summary>
    private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "svm-" + Guid.NewGuid().ToString("N"))).FullName;

    /// <summary>
    /// Returns the full path, which the multi-project constructor needs; the single-project
    /// constructor takes the folder and the file name separately.
    /// </summary>
    private string Write(string name, string xml)
    {
        File.WriteAllText(Path.Combine(_dir, name), xml);
        return Path.Combine(_dir, name);
    }

    private static XmlDocument Doc(string xml)
    {
        var doc = new XmlDocument();
        doc.LoadXml(xml);
        return doc;
    }

    // Runs the engine's own asynchronous validation and returns the group it reports.
    private static ProjectValidityGroup Run(SVM svm, Action validate)
    {
        ProjectValidityGroup result = null;
        Exception error = null;
        var done = new ManualResetEvent(false);
        // Either event releases the wait; the handlers only record what arrived.
        ValidationCompletedEventHandler ready = g => { result = g; done.Set(); };
        CalraVia.GUIMasterCommon.ErrorCollectedEventHandler failed = (s, e) => { error = e; done.Set(); };
        svm.ValidationResultReady += ready;
        svm.ErrorCollected += failed;
        validate();
        // Waits up to 20 seconds, so a validation that never reports fails the test instead of
        // hanging it.
        Assert.True(done.WaitOne(20000));
        // Unsubscribing keeps the next Run on the same engine from firing this run's handlers into
        // stale locals.
        svm.ValidationResultReady -= ready;
        svm.ErrorCollected -= failed;
        // An error reported through ErrorCollected fails the test here rather than returning a
        // null group.
        Assert.Null(error);
        return result;
    }

    private List<ValidityItem> ValidateOne(SVM svm, string project, List<string> modifiedLeaves = null)
    {
        // A null modifiedLeaves gives a full validation; owner id -100 with Guid.Empty selects the
        // single-project items.
        return Run(svm, () => svm.Validate(Doc(project), modifiedLeaves))
            .GetValidityItemsByOwnerIdsAndGuid(new List<int> { -100 }, Guid.Empty);
    }

    [Fact]
    public void OneProjectGivesTheViolationWithLeafSeverityAndMessage()
    {
        // This rule sets severity 'warning'; the rule-family theory below, whose rules set none,
        // gets ERROR items.
        Write("rules.xml", "<rules><rule name='inclusion' severity='warning'><lower>1</lower><upper>10</upper><leaf leaf='project/maxUsers'/></rule></rules>");
        var svm = new SVM(_dir, "rules.xml", "en", null);

        // 12 lies outside 1..10, so exactly one item is expected.
        var items = ValidateOne(svm, "<project><maxUsers>12</maxUsers></project>");

        var item = Assert.Single(items);
        Assert.Equal("project/maxUsers", item.AbsolutePath);
        Assert.Equal("project/maxUsers", item.Leaf);
        Assert.Equal(Severity.WARNING, item.Severity);
        Assert.Equal(-100, item.OwnerId);
        // Without leaf descriptions, the message names the leaf path itself.
        Assert.Equal("project/maxUsers: the value 12 must be between 1 and 10.", item.ItemValidityDescription);
        // A full run on the same engine with a value inside the range leaves no item, so the
        // earlier violation does not survive.
        Assert.Empty(ValidateOne(svm, "<project><maxUsers>7</maxUsers></project>"));
    }

    [Fact]
    public void ALanguageWithoutItsTextsValidatesWithTheEnglishOnes()
    {
        Write("rules.xml", "<rules><rule name='inclusion'><lower>1</lower><upper>10</upper><leaf leaf='project/maxUsers'/></rule></rules>");
        var svm = new SVM(_dir, "rules.xml", "en", null);

        // Only rules.xml is in the folder, so the message below is the English one.
        svm.ChangeLanguage("it", null);

        Assert.Equal("project/maxUsers: the value 12 must be between 1 and 10.",
            Assert.Single(ValidateOne(svm, "<project><maxUsers>12</maxUsers></project>")).ItemValidityDescription);
    }

    [Fact]
    public void TheMessageNamesTheDescriptionsOfTheLeafThatTheEditorsHandOver()
    {
        Write("rules.xml", "<rules><rule name='inclusion'><lower>1</lower><upper>10</upper><leaf leaf='project/maxUsers'/></rule></rules>");
        var svm = new SVM(_dir, "rules.xml", "en", null);
        // the SDC's table: each leaf with the descriptions of its parameters, merged over the steps
        svm.HtLeafDescription = new Hashtable { { "project/maxUsers", new List<string> { "Maximum users", "Maximum users", "Users" } } };

        // The three descriptions become "Maximum users;Users": the duplicate is dropped, the order
        // is kept, and ';' joins them in place of the path.
        Assert.Equal("Maximum users;Users: the value 12 must be between 1 and 10.",
            Assert.Single(ValidateOne(svm, "<project><maxUsers>12</maxUsers></project>")).ItemValidityDescription);
    }

    [Fact]
    public void UnknownRuleNameGivesTheEnginesError()
    {
        Write("bad.xml", "<rules><rule name='nosuchrule'/></rules>");
        // An unknown rule name fails while the engine is being built, not at validation.
        var e = Assert.Throws<BTException>(() => new SVM(_dir, "bad.xml", "en", null));
        Assert.Equal("Unknown rule name: nosuchrule", e.Message);
    }

    [Fact]
    public void ModifiedLeavesRerunOnlyTheirChecks()
    {
        // The <checks> list declares checks 1 and 2 with their leaves, and each <check id> element
        // then holds the rules of that check, so a modified leaf can be tied to the check that
        // must run again.
        Write("rules.xml", "<rules><checks><check id='1' type='normal'><leaf>p/a</leaf></check><check id='2' type='normal'><leaf>p/b</leaf></check></checks>"
            + "<check id='1'><rule name='inclusion'><lower>0</lower><upper>5</upper><leaf leaf='p/a'/></rule></check>"
            + "<check id='2'><rule name='inclusion'><lower>0</lower><upper>5</upper><leaf leaf='p/b'/></rule></check></rules>");
        var svm = new SVM(_dir, "rules.xml", "en", null);
        // Both values exceed 5, so there is one item per check.
        Assert.Equal(2, ValidateOne(svm, "<p><a>9</a><b>9</b></p>").Count);

        // Both are mended, but only p/a is reported modified: the stale item of check 2 stays.
        var items = ValidateOne(svm, "<p><a>1</a><b>1</b></p>", new List<string> { "P/A" });

        // Check 1 was rerun although "P/A" was passed in upper case, so modified leaves are
        // matched without regard to case; check 2 was not rerun, so its item remains.
        Assert.Equal("p/b", Assert.Single(items).AbsolutePath);
        Assert.Equal(2, items[0].CheckId);
        // A full run with no modified leaves reruns both checks and clears that item.
        Assert.Empty(ValidateOne(svm, "<p><a>1</a><b>1</b></p>"));
    }

    [Theory]
    [InlineData("<rule name='exclusion'><lower>1</lower><upper>10</upper><leaf leaf='p/v'/></rule>", "<p><v>11</v></p>", "<p><v>5</v></p>")]
    [InlineData("<rule name='inrange'><masterLeafLowerBound dataSource='p/l' leaf='lo'/><masterLeafUpperBound dataSource='p/l' leaf='hi'/><slaveLeaf dataSource='p/l' leaf='v'/></rule>",
        "<p><l><item id='1'><lo>1</lo><hi>5</hi><v>3</v></item><item id='2'><lo>6</lo><hi>9</hi><v>9</v></item></l></p>", "<p><l><item id='1'><lo>1</lo><hi>5</hi><v>6</v></item></l></p>")]
    [InlineData("<rule name='complexoutofrange'><masterLeafLowerBound leaf='p/lo'/><masterLeafUpperBound leaf='p/hi'/><masterLeafLowerBoundAddendum leaf='p/la'/><masterLeafUpperBoundAddendum leaf='p/ua'/><slaveLeaf leaf='p/v'/></rule>",
        "<p><lo>10</lo><hi>20</hi><la>0</la><ua>5</ua><v>26</v></p>", "<p><lo>10</lo><hi>20</hi><la>0</la><ua>5</ua><v>22</v></p>")]
    [InlineData("<rule name='equality'><slaveLeaf leaf='p/v'/><value type='regex'>[a-z]+</value></rule>", "<p><v>abc</v></p>", "<p><v>ab1</v></p>")]
    [InlineData("<rule name='minimum'><count>2</count><leaf dataSource='p/l' leaf='v'/></rule>", "<p><l><item><v/></item><item><v/></item></l></p>", "<p><l><item><v/></item></l></p>")]
    [InlineData("<rule name='maximum_with_value'><count>1</count><value>x</value><leaf dataSource='p/l' leaf='v'/></rule>",
        "<p><l><item><v>x</v></item><item><v>y</v></item></l></p>", "<p><l><item><v>x</v></item><item><v>x</v></item></l></p>")]
    [InlineData("<rule name='dynamicmaximum_with_value'><count>1</count><leaf dataSource='p/l' leaf='v'/></rule>",
        "<p><l><item id='1'><v>a</v></item><item id='2'><v>b</v></item></l></p>", "<p><l><item id='1'><v>a</v></item><item id='2'><v>a</v></item></l></p>")]
    [InlineData("<rule name='dependency'><masterLeaf leaf='p/a'/><slaveLeaf leaf='p/b'/></rule>", "<p><a/><b/></p>", "<p><a/></p>")]
    [InlineData("<rule name='inverseconflict'><masterLeaf leaf='p/a'/><slaveLeaf leaf='p/b'/></rule>", "<p><a/></p>", "<p/>")]
    [InlineData("<rule name='valuedependency'><masterLeaf dataSource='p/l' leaf='m'/><masterLeafValue>1</masterLeafValue><slaveLeaf dataSource='p/l' leaf='s'/><slaveLeafValue>on</slaveLeafValue></rule>",
        "<p><l><item id='1'><m>1</m><s>on</s></item><item id='2'><m>0</m><s>off</s></item></l></p>", "<p><l><item id='1'><m>1</m><s>off</s></item></l></p>")]
    [InlineData("<rule name='existonvalue'><masterLeaf leaf='p/m'/><masterLeafValue>1</masterLeafValue><slaveLeaf leaf='p/s'/></rule>", "<p><m>1</m><s/></p>", "<p><m>1</m></p>")]
    [InlineData("<rule name='dynamicvaluedependency'><masterLeaf dataSource='p/a' leaf='v'/><slaveLeaf dataSource='p/b' leaf='v'/></rule>",
        "<p><a><item id='1'><v>1</v></item><item id='2'><v>2</v></item></a><b><item id='1'><v>2</v></item></b></p>", "<p><a><item id='1'><v>1</v></item></a><b><item id='1'><v>3</v></item></b></p>")]
    [InlineData("<rule name='dynamicopenaddressdependency'><interfacesLeaf dataSource='p/i' leaf='v'/><addressesLeaf dataSource='p/a' leaf='v' end='3'/></rule>",
        "<p><i><item id='1'><v>if1</v></item></i><a><item id='1'><v>if1#3</v></item><item id='2'><v>7</v></item></a></p>", "<p><i><item id='1'><v>if1</v></item></i><a><item id='1'><v>if2#3</v></item></a></p>")]
    [InlineData("<rule name='conditioneddynamicvaluedependency'><masterLeaf dataSource='p/l' leaf='m'/><slaveLeaf dataSource='p/l' leaf='s'/><controlLeaf dataSource='p/l' leaf='on'><compare>equals</compare><value>1</value></controlLeaf></rule>",
        "<p><l><item id='1'><on>1</on><m>5</m><s>5</s></item><item id='2'><on>0</on><m>5</m><s>6</s></item><item id='3'><on>1</on><m>5</m></item></l></p>", "<p><l><item id='1'><on>1</on><m>5</m><s>6</s></item></l></p>")]
    [InlineData("<rule name='netmask'><leaf leaf='p/mask'/></rule>", "<p><mask>255.255.255.0</mask></p>", "<p><mask>255.0.255.0</mask></p>")]
    [InlineData("<rule name='subnetmaskcheck'><masterLeaf leaf='p/ip'/><maskLeaf leaf='p/mask'/><slaveLeaf leaf='p/gw'/></rule>",
        "<p><ip>192.168.1.10</ip><mask>255.255.255.0</mask><gw>192.168.1.1</gw></p>", "<p><ip>192.168.1.10</ip><mask>255.255.255.0</mask><gw>192.168.2.1</gw></p>")]
    [InlineData("<rule name='addressesoverlap'><idSource dataSource='p/l' lowerBound='lo' upperBound='hi'/></rule>",
        "<p><l><item id='1'><lo>1</lo><hi>3</hi></item><item id='2'><lo>4</lo><hi>5</hi></item></l></p>", "<p><l><item id='1'><lo>1</lo><hi>3</hi></item><item id='2'><lo>3</lo><hi>5</hi></item></l></p>")]
    [InlineData("<rule name='bfacodelengthcheck'><leaf leaf='p/c'/><length>4</length></rule>", "<p><c>ABCD</c></p>", "<p><c>ABC</c></p>")]
    [InlineData("<rule name='macaddress'><leaf dataSource='p/d' leaf='macAddress'/></rule>",
        "<p><d><item><guid>6f9619ff-8b86-d011-b42d-00c04fc964ff</guid><macAddress>00:1A:2b:3C:4d:5E</macAddress></item><item/></d></p>", "<p><d><item><guid>6f9619ff-8b86-d011-b42d-00c04fc964ff</guid><macAddress>00:1A:2b:3C:4d</macAddress></item></d></p>")]
    [InlineData("<rule name='pwdopen'><leaf dataSource='p/d' leaf='passwordOpen'/></rule>",
        "<p><d><item><guid>6f9619ff-8b86-d011-b42d-00c04fc964ff</guid><passwordOpen>12345</passwordOpen></item></d></p>", "<p><d><item><guid>6f9619ff-8b86-d011-b42d-00c04fc964ff</guid><passwordOpen>12a45</passwordOpen></item></d></p>")]
    public void EachRuleFamilyPassesGoodInputAndFlagsBadInput(string rule, string good, string bad)
    {
        // Only this row's rule is in the file, so any item comes from it alone.
        Write("rules.xml", "<rules>" + rule + "</rules>");
        var svm = new SVM(_dir, "rules.xml", "en", null);

        Assert.Empty(ValidateOne(svm, good));
        var item = Assert.Single(ValidateOne(svm, bad));
        // No row sets a severity, and each flagged item must be an ERROR.
        Assert.Equal(Severity.ERROR, item.Severity);
        // A description still holding this resource name would mean the message text was not
        // found.
        Assert.DoesNotContain("SVM.Messages", item.ItemValidityDescription);
    }

    [Fact]
    public void MinimumCountsOnlyTheItemsWhoseFixedLeavesHoldTheirValues()
    {
        // fixed_leaves limits the counting to items whose 'on' leaf holds 1.
        Write("rules.xml", "<rules><rule name='minimum'><count>2</count><leaf dataSource='p/l' leaf='v'/><fixed_leaves><leaf value='1'>on</leaf></fixed_leaves></rule></rules>");
        var svm = new SVM(_dir, "rules.xml", "en", null);

        Assert.Empty(ValidateOne(svm, "<p><l><item><on>1</on><v/></item><item><on>1</on><v/></item></l></p>"));
        // Both items have a v leaf, but only one has on = 1, so a count of 1 falls below 2 and the
        // item points at p/l/v.
        Assert.Equal("p/l/v", Assert.Single(ValidateOne(svm, "<p><l><item><on>1</on><v/></item><item><on>0</on><v/></item></l></p>")).AbsolutePath);
    }

    [Fact]
    public void MultiProjectValidatesEachProjectThePlantAndTheCrossProjectRules()
    {
        // Sets up three rule sets: plant rules over the plant document, multi-project rules across
        // projects, and per-type rules keyed by DeviceTypeIdentifier, here the one type "T".
        string plantRules = Write("plant.xml", "<rules><rule name='macaddress'><leaf dataSource='plant/devices' leaf='macAddress'/></rule></rules>");
        string multiRules = Write("multi.xml", "<rules><rule name='addressesoverlapmultiproject'><idSource dataSource='p/a' lowerBound='lo' upperBound='hi'/></rule></rules>");
        var type = new DeviceTypeIdentifier("T");
        var rules = new Dictionary<DeviceTypeIdentifier, string> { { type, Write("t.xml", "<rules><rule name='inclusion'><lower>1</lower><upper>10</upper><leaf leaf='p/v'/></rule></rules>") } };
        var svm = new SVM(plantRules, multiRules, rules, new Hashtable(), "en", null);
        Guid g1 = Guid.NewGuid(), g2 = Guid.NewGuid();
        // {0} takes the device guid and {1} the project name; both devices share one MAC address.
        string device = "<item><guid>{0}</guid><macAddress>00:11:22:33:44:55</macAddress><projectName>{1}</projectName><deviceType>T</deviceType></item>";
        XmlDocument plant = Doc("<plant><devices>" + string.Format(device, g1, "A") + string.Format(device, g2, "B") + "</devices></plant>");
        // Project g1 breaks inclusion with 12, and its range 1..3 overlaps g2's range 3..4 at 3;
        // g2 alone passes its own rules.
        var items = new List<ValidationItem>
        {
            new ValidationItem { DeviceType = type, Guid = g1, XmlToValidate = Doc("<p><v>12</v><a><item id='1'><lo>1</lo><hi>3</hi></item></a></p>") },
            new ValidationItem { DeviceType = type, Guid = g2, XmlToValidate = Doc("<p><v>2</v><a><item id='1'><lo>3</lo><hi>4</hi></item></a></p>") }
        };

        ProjectValidityGroup group = Run(svm, () => svm.Validate(plant, items));

        // Guid.Empty finds g1's item here, so it acts as any project, while the query for g2 below
        // is empty.
        Assert.Equal("p/v", Assert.Single(group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -100 }, Guid.Empty)).AbsolutePath);
        Assert.Empty(group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -100 }, g2));
        var plantItems = group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -101 }, Guid.Empty);
        // The shared MAC address yields two plant items.
        Assert.Equal(2, plantItems.Count);
        Assert.Contains("00:11:22:33:44:55", plantItems[0].ItemValidityDescription);
        var overlap = Assert.Single(group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -102 }, g1));
        // The overlap item lists both projects, g1 first and then g2.
        Assert.Equal(new[] { g1, g2 }, overlap.Guids);
        Assert.Contains("3", overlap.ItemValidityDescription);

        // The second project is mended; only it and the cross-project rules run again.
        items[1].XmlToValidate = Doc("<p><v>2</v><a><item id='1'><lo>5</lo><hi>6</hi></item></a></p>");
        // Only g2 is reported modified, and its new range 5..6 no longer overlaps 1..3.
        group = Run(svm, () => svm.Validate(plant, items, new List<Guid> { g2 }, null, ValidationReason.PrjUpdate));

        // The cross-project items are recomputed and now empty.
        Assert.Empty(group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -102 }, Guid.Empty));
        // g1 was not rerun, so its item from the first run stays, and the plant still has two
        // items.
        Assert.Single(group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -100 }, g1));
        Assert.Equal(2, group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -101 }, Guid.Empty).Count);

        // The first project and the plant are reported modified at once, as the flag-based reasons allow.
        items[0].XmlToValidate = Doc("<p><v>5</v><a><item id='1'><lo>1</lo><hi>3</hi></item></a></p>");
        // Both flags in one reason rerun g1, now at 5, together with the plant.
        group = Run(svm, () => svm.Validate(plant, items, new List<Guid> { g1 }, null, ValidationReason.ProjectModified | ValidationReason.PlantModified));

        // With 5 inside 1..10, g1's inclusion item is gone.
        Assert.Empty(group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -100 }, g1));
    }
}
