/*
 * Runs every XLC job, plus the background-process restart, against the installation in the test
 * output folder, and checks the exact text of each refusal. Failure rebuilds the message XLC is
 * expected to throw, so a change to the separator or to one resource string shows up in every test
 * at once. ThrowsAsync<Exception> passes only for that exact type, so each refusal here must be a
 * plain Exception and not one of the subclasses RuleTests expects.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Xunit;
using XLstatLicenseManager.Localization;
using XLstatLicenseManager.Models;

/// <summary>Each job of the licence manager against the tool stand-in, which always refuses.</summary>
public class JobTests
{
    /// <summary>
    /// Shared by all tests; RuleTests shows that XLC runs the tool named ProductInfo.CmdToolName
    /// plus .exe from this root folder.
    /// </summary>
    static readonly InstallationModel install = new InstallationModel(AppDomain.CurrentDomain.BaseDirectory);
    /// <summary>
    /// xUnit makes a new JobTests for each test, so every test gets its own XLC; false keeps
    /// --excel off the tool's arguments.
    /// </summary>
    readonly XLC xlc = new XLC(install, false);

    static string Failure(string operation, string error) => operation + Strings.ColonSeparator + error;

    [Fact]
    public async Task Status_ReportsAnUnregisteredMachine()
    {
        var status = await xlc.GetStatusAsync();
        // The host id must be exactly 16 uppercase hex digits, such as 0123456789ABCDEF; a
        // lowercase or shorter id fails.
        Assert.Matches("^[0-9A-F]{16}$", status.HostId);
        Assert.Equal(Strings.UiStatusTextUnregisteredFree, status.Status);
        Assert.Equal(Strings.UiStatusMiscUnknown, status.Domain);
        Assert.Equal(Strings.ErrorNoLicense, status.Error);
        // An unregistered machine gets DateTime.MaxValue, not the MinValue that an unparsable date
        // gives.
        Assert.Equal(DateTime.MaxValue, status.Expiration);
        Assert.False(status.IsActivated);
    }

    [Fact]
    public async Task ActivateOnline_IsRefusedForTheKey()
    {
        var e = await Assert.ThrowsAsync<Exception>(() => xlc.ActivateLicenseAsync(" KEY-1 "));
        Assert.Equal(Failure(Strings.MessageFailedActivate, Strings.ErrorInvalidKey), e.Message);
    }

    [Fact]
    public async Task ActivateOffline_ReturnsTheRequestForKeyAndHost()
    {
        string request = await xlc.ActivateLicenseOfflineAsync("KEY-2");
        Assert.Contains("Key: KEY-2\n", request);
        Assert.Contains("Host: " + (await xlc.GetStatusAsync()).HostId, request);
    }

    [Fact]
    public async Task Deactivate_OnlineAndOffline_AreRefusedWithoutLicence()
    {
        var online = await Assert.ThrowsAsync<Exception>(() => xlc.DeactivateLicenseAsync());
        var offline = await Assert.ThrowsAsync<Exception>(() => xlc.DeactivateLicenseOfflineAsync());
        Assert.Equal(Failure(Strings.MessageFailedDeactivate, Strings.ErrorNoLicense), online.Message);
        Assert.Equal(online.Message, offline.Message);
    }

    [Fact]
    public async Task Refresh_IsRefusedWithoutLicence()
    {
        var e = await Assert.ThrowsAsync<Exception>(() => xlc.RefreshLicenseAsync());
        Assert.Equal(Failure(Strings.MessageFailedRefresh, Strings.ErrorNoLicense), e.Message);
    }

    [Fact]
    public async Task Import_RefusesAnUnverifiableAndAMissingFile()
    {
        // GetTempFileName creates an empty file, so the first import reads a file that exists but
        // cannot be verified; deleting it before the second call turns the same path into a
        // missing one.
        string file = Path.GetTempFileName();
        var unverified = await Assert.ThrowsAsync<Exception>(() => xlc.ImportLicenseAsync(file));
        File.Delete(file);
        var missing = await Assert.ThrowsAsync<Exception>(() => xlc.ImportLicenseAsync(file));
        Assert.Equal(Failure(Strings.MessageFailedImport, Strings.ErrorInvalidResponseFile), unverified.Message);
        Assert.Equal(Failure(Strings.MessageFailedImport, Strings.ErrorNotFound), missing.Message);
    }

    [Fact]
    public async Task Restart_StartsTheBackgroundProcess_OrSaysItCouldNot()
    {
        Assert.True(await new CydaZoBackgroundProcess(install).RestartAsync());
        string empty = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
        Assert.False(new CydaZoBackgroundProcess(new InstallationModel(empty)).Restart());
    }
}
