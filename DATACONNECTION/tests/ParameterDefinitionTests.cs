/*
 * Tests that the shipped parameter definitions load into the per-model tables, survive ExportXML
 * and a reload unchanged, and convert values between splicer commands and grid text by type.
 * Define gives each test a freshly loaded state from an emptied temporary working folder. Groups
 * serializes four groups into one string so whole tables compare at once, and Find picks one
 * definition out of a group.
 */
using System.Collections;
using System.IO;
using System.Xml;
using DATACONNECTION;
using Xunit;

public class ParameterDefinitionTests
{
    // A fresh working folder holding the shipped definitions (under the test host the executable
    // is not beside them), loaded.
    static void Define()
    {
        // The folder is deleted first so that a file left by an earlier run, such as one written
        // by ExportXML, never takes the place of the shipped copy.
        string dir = Path.Combine(Path.GetTempPath(), "pdtests");
        if (Directory.Exists(dir)) { Directory.Delete(dir, true); }
        Directory.CreateDirectory(dir);
        Directory.SetCurrentDirectory(dir);
        Directory.CreateDirectory(FileIO.PATH);
        // The source path is built from the assembly's folder because the current directory is now
        // the temporary one. File.Copy without overwrite relies on the folder having just been
        // emptied.
        File.Copy(Path.Combine(Path.GetDirectoryName(typeof(FsmParam).Assembly.Location), "ParameterDefinition.xml"), XMLTag.FILE_NAME);
        FsmParam.DefineAllParametersFromFile();
    }

    static string Groups(Hashtable table)
    {
        string xml = "";
        foreach (string id in new[] { "SPL", "HEAT", "UTY", "MEM" })
        {
            // A group missing from the table casts to null and this call throws, so a lost group
            // fails the test instead of being skipped.
            xml += ((ParameterCollection)table[id]).CreateXMLElement(new XmlDocument()).OuterXml;
        }
        return xml;
    }

    static ParameterDefinition Find(Hashtable table, string group, string id)
    {
        foreach (ParameterItem item in ((ParameterCollection)table[group]).parameters)
        {
            // The first matching identifier wins, and null is returned when none matches.
            if (item.definition.identifier == id) { return item.definition; }
        }
        return null;
    }

    [Fact]
    public void ShippedDefinitionsSurviveExportAndReload()
    {
        Define();
        Assert.Equal(12, ((ParameterCollection)FsmParam.parametersTable41R["MEM"]).Count);
        // These snapshots are taken before the export so the reloaded tables can be compared
        // against them.
        string s31 = Groups(FsmParam.parametersTable31S), r31 = Groups(FsmParam.parametersTable31R);

        FsmParam.ExportXML();
        FsmParam.DefineAllParametersFromFile();

        // ExportXML writes the 31S and 31R groups, each under its own model.
        Assert.Equal(s31, Groups(FsmParam.parametersTable31S));
        Assert.Equal(r31, Groups(FsmParam.parametersTable31R));
        Assert.True(FsmParam.CheckNewDefinition("31S", "V1.01"));
        Assert.False(FsmParam.CheckNewDefinition("41R", "V1.00"));
        Define(); // the shipped definitions again for the tests after this one
    }

    [Fact]
    public void CommandsAndGridTextsConvertByType()
    {
        Define();
        // enum: command code <-> text; unknown values pass unchanged
        ParameterDefinition align = Find(FsmParam.parametersTable31S, "SPL", "ALIGN");
        Assert.Equal("CLAD", align.ReplaceCommandToText("1", "SM"));
        Assert.Equal("0", align.ReplaceTextToCommand("CORE", "SM"));
        Assert.Equal("7", align.ReplaceCommandToText("7", "SM"));
        // numeral with two decimal places
        ParameterDefinition loss = Find(FsmParam.parametersTable31S, "SPL", "LOSSLIMIT");
        // The expected text is formatted with the current culture, so the test holds whatever
        // decimal separator is in use. Command 5 with two decimal places reads as 0.05.
        Assert.Equal(0.05m.ToString("F2"), loss.ReplaceCommandToText("5", "SM"));
        // In the other direction, the text 0.15 becomes command 15.
        Assert.Equal("15", loss.ReplaceTextToCommand(0.15m.ToString(), "SM"));
        Assert.Equal(1m.ToString("F2"), loss.max);
        Assert.False(loss.IsVisible("BLANK"));
        // date: splicer yyyyMMdd <-> grid yyyy/MM/dd
        ParameterDefinition date = Find(FsmParam.parametersTable31S, "UTY", "MAINTDATE");
        Assert.Equal("2024/02/29", date.ReplaceCommandToText("20240229", null));
        Assert.Equal("20240229", date.ReplaceTextToCommand("2024/02/29", null));
        // per mode initial values, languages by licensed area, memory error codes
        Assert.Equal("MM-AUTO", Find(FsmParam.parametersTable31S, "SPL", "MODETITLE1").GetInitial("MM"));
        Assert.Equal(new[] { "English", "Japanese" }, Find(FsmParam.parametersTable31S, "UTY", "LANGUAGE").GetLanguageList("JAPAN"));
        ParameterDefinition err = Find(FsmParam.parametersTable41R, "MEM", "ERR");
        // An empty code maps to an empty text.
        Assert.Equal(new[] { "LOSS", "OFFSET", "" }, err.ReceiveDataToStr(new[] { "1", "3", "" }, "MODE_DEFAULT"));
        Assert.Equal(new[] { "1", "3" }, err.StrToReceiveData(new[] { "LOSS", "OFFSET" }, "MODE_DEFAULT"));
    }
}
