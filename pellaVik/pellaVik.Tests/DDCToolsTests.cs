/*
 * xUnit tests that drive DDCTools against the first monitor from GetMonitors: naming, the
 * capabilities string, setting and reading the D6 and 10 codes, and rejecting a non-hex code.
 */
using System.Linq;
using pellaVik;
using Xunit;

public class DDCToolsTests
{
    /// <summary>
    /// xUnit builds a new test-class instance for each test, so every test gets its own DDCTools.
    /// </summary>
    private readonly DDCTools ddc = new DDCTools();

    [Fact]
    public void GetMonitorsListsHandlesAndDeviceNames()
    {
        var monitors = ddc.GetMonitors();
        Assert.NotEmpty(monitors);
        Assert.Equal("Display 0", monitors[0].Name);
        Assert.NotEqual(System.IntPtr.Zero, monitors[0].Desktop);
    }

    [Fact]
    public void GetCapabilitiesReturnsTheMonitorsString()
    {
        string caps = ddc.GetCapabilities(ddc.GetMonitors().First());
        Assert.StartsWith("(prot(monitor)", caps);
        Assert.Contains("D6", caps);
    }

    [Fact]
    public void SetDDCFeatureD6SwitchesPowerAndIsDDCFeatureSupportedReadsIt()
    {
        var monitor = ddc.GetMonitors().First();
        try
        {
            Assert.True(ddc.SetDDCFeature(monitor, "D6", 5));
            Assert.True(ddc.IsDDCFeatureSupported(monitor, "D6"));
            // A readable feature at 0 counts as unsupported.
            Assert.True(ddc.SetDDCFeature(monitor, "10", 0));
            Assert.False(ddc.IsDDCFeatureSupported(monitor, "10"));
        }
        finally
        {
            // Runs even when an assertion above fails, setting D6 to 1 and 10 to 50 so later tests
            // see those values.
            ddc.SetDDCFeature(monitor, "D6", 1);
            ddc.SetDDCFeature(monitor, "10", 50);
        }
    }

    [Fact]
    public void CodeThatIsNotHexFailsWithoutThrowing()
    {
        var monitor = ddc.GetMonitors().First();
        // Expects a false result rather than an exception.
        Assert.False(ddc.SetDDCFeature(monitor, "XY", 1));
        Assert.False(ddc.IsDDCFeatureSupported(monitor, "E0"));
    }
}
