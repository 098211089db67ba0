/*
 * Each test builds a deployment share in the temp folder, with Definitions as the wizard
 * definition folder. It creates empty files there and checks which path FindFile returns for the
 * file name. A fresh GUID in the share's name keeps runs apart, and Dispose removes the share with
 * everything in it.
 */
using System;
using System.IO;
using MDTWizardStudio;
using Xunit;

// FindFile builds Windows paths with backslashes: run under Mono with MONO_IOMAP=all (test.sh sets it).
public class UtilityTests : IDisposable
{
    private readonly string share = Path.Combine(Path.GetTempPath(), "share" + Guid.NewGuid().ToString("N"));
    private readonly string definition;

    public UtilityTests()
    {
        definition = Path.Combine(share, "Definitions");
        Directory.CreateDirectory(definition);
    }

    public void Dispose() => Directory.Delete(share, true);

    /// <summary>
    /// Touch creates an empty file at the parts below the share, together with any missing folders.
    /// </summary>
    private void Touch(params string[] parts) 
    {
        var path = Path.Combine(share, Path.Combine(parts));
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.WriteAllText(path, "");
    }

    [Fact]
    public void FindFile_PrefersTheDeploymentSharesScripts()
    {
        Touch("Control", "Version.xml");
        Touch("Scripts", "Wizard.hta");
        Touch("Definitions", "Wizard.hta");
        // With Control\Version.xml present, the share's Scripts folder wins over the copy in the
        // definition folder.
        Assert.Equal(share + @"\Scripts\Wizard.hta", Utility.FindFile(definition, "Wizard.hta"));
    }

    [Fact]
    public void FindFile_FallsBackToTheDefinitionFolder()
    {
        Touch("Scripts", "Wizard.hta");
        Touch("Definitions", "Wizard.hta");
        // Without Version.xml the Scripts copy is ignored, and FindFile returns the file next to
        // the definition.
        Assert.Equal(definition + @"\Wizard.hta", Utility.FindFile(definition, "Wizard.hta"));
    }

    [Fact]
    public void FindFile_ReturnsEmptyWhenNowhere()
    {
        Touch("Control", "Version.xml");
        Assert.Equal("", Utility.FindFile(definition, "Wizard.hta"));
    }
}
