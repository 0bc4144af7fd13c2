using System.IO;
using Xunit;

public class UninstallTests
{
    // The installer's caller hands in the state saved at install; with no nested installers
    // a null state is what the base class expects.
    static bool Uninstall() { new InstallClass().Uninstall(null); return File.Exists(IniFile.INI_FILE_NAME); }

    [Fact]
    public void DeletesReadOnlyFileWhenNeitherFlagIsSet()
    {
        IniFile.Create();
        IniFile.backup_.value = false;
        File.SetAttributes(IniFile.INI_FILE_NAME, FileAttributes.ReadOnly);
        Assert.False(Uninstall());
    }

    [Theory]
    [InlineData("Backup")]
    [InlineData("IgnoreDelete")]
    public void KeepsFileAndResetsBackupWhenAFlagIsTrue(string key)
    {
        var flag = new IniFile.StBoolParameter(key, false);
        flag.value = true;
        Assert.True(Uninstall());
        Assert.False(IniFile.backup_.value);
        File.Delete(IniFile.INI_FILE_NAME);
    }
}
