/*
 * Wraps the license command-line tool that sits in the installation's root folder. Each operation
 * builds an argument list and appends "--excel" through GetArgs when the constructor allowed Excel
 * to run. It then runs the tool through CommandLine and passes the exit code to ThrowOnError,
 * which turns any nonzero code into an exception with a localized message. GetStatusAsync instead
 * parses the tool's "key: value" text output into a LicenseStatusModel, translating known English
 * values through TranslateString. The offline variants have the tool write its result into a
 * temporary file, which is read back and then deleted.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Utils;
using XLstatLicenseManager.Localization;

namespace XLstatLicenseManager.Models
{
    public class XLC
    {
        public XLC(InstallationModel install, bool allowExcelRunning)
        {
            this.IsExcelAllowedToRun = allowExcelRunning;
            // The tool is expected as the command-line tool name plus ".exe" directly under
            // RootFolder, and no existence check happens here.
            this.ExecutablePath      = Path.Combine(install.RootFolder, ProductInfo.CmdToolName + ".exe");
        }

        public bool IsExcelAllowedToRun { get; private set; }

        public string ExecutablePath { get; private set; }

        /// <summary>
        /// Maps fixed English strings from the tool's output to localized text. Null or empty input
        /// becomes "", and unmatched text is returned unchanged. Matching is exact and
        /// case-sensitive.
        /// </summary>
        private string TranslateString(string xlcString)
        {
            if (string.IsNullOrEmpty(xlcString))
                return "";

            switch (xlcString)
            {
                //Some generic strings.
                case "Unknown":                 return Strings.UiStatusMiscUnknown;
                case "Unlimited":               return Strings.UiStatusMiscUnlimited;
                case "Yes":                     return Strings.UiStatusMiscYes;
                case "No":                      return Strings.UiStatusMiscNo;

                case "Registered (expiring license)":                   return Strings.UiStatusTextRegisteredExpiring;
                case "Registered (perpetual license)":                  return Strings.UiStatusTextRegisteredPerpetual;
                case "Unregistered (free version)":                     return Strings.UiStatusTextUnregisteredFree;
                case "Unregistered (free version, your perpetual license has reached its end of update)":  return Strings.UiStatusTextUnregisteredPerpetual;
                case "Unregistered (free version, license expired)":    return Strings.UiStatusTextUnregisteredExpired;

                //Modes.
                case "SingleNode":              return Strings.UiStatusModeSinglenode;
                case "Network Client":          return Strings.UiStatusModeNetworkClient;
                case "Campus Workstation":      return Strings.UiStatusModeCampusWorkstation;
                case "Campus Session":          return Strings.UiStatusModeCampusSession;

                //Domains.
                case "STUDENT":                 return Strings.UiStatusDomainStudent;
                case "COMPANY":                 return Strings.UiStatusDomainCompany;
                case "EDITOR":                  return Strings.UiStatusDomainEditor;
                case "ACADEMIC":                return Strings.UiStatusDomainAcademic;
                case "CLASSROOM":               return Strings.UiStatusDomainClassroom;
                case "LARGE_CAMPUS":            return Strings.UiStatusDomainLargeCampus;
                case "SMALL_CAMPUS":            return Strings.UiStatusDomainSmallCampus;
                case "TRIAL":                   return Strings.UiStatusDomainTrial;
                case "OTHER":                   return Strings.UiStatusDomainOther;

                default:
                    // Example: "License error (code 42)" keeps everything from index 14, which is
                    // "(code 42)". The result is the localized error label, a space, then "(code
                    // 42)".
                    if (xlcString.StartsWith("License error (code "))
                        return Strings.UiStatusTextError + " " + xlcString.Substring(14);
                    return xlcString;
            }
        }

        /// <summary>Queries the command line tool for license status information.</summary>
        public async Task<LicenseStatusModel> GetStatusAsync()
        {
            //Check if it's activated.
            CommandLine.Output isActivatedOutput = await CommandLine.RunAsync(this.ExecutablePath, new[] { "isactivated", "--excel" });
            // Exit codes 0 and 9 count as not activated, and every other exit code counts as
            // activated. This call is never passed to ThrowOnError. Both queries in this method
            // pass "--excel" directly rather than through GetArgs, so they include it whatever
            // IsExcelAllowedToRun is.
            bool isActivated = isActivatedOutput.ExitCode != 0 && isActivatedOutput.ExitCode != 9;

            //Get license information.
            CommandLine.Output output = await CommandLine.RunAsync(this.ExecutablePath, new[] { "status", "--light", "--excel" });
            // A nonzero status exit code throws before any output is parsed.
            ThrowOnError(Strings.MessageFailedStatus, output.ExitCode);

            var status = new LicenseStatusModel();
            // These stay MaxValue when the output has no Expiration or Maintenance_Expiration
            // line. A line that is present but unparsable yields MinValue from ParseDate instead.
            status.Expiration    = DateTime.MaxValue;
            status.EndOfUpdates  = DateTime.MaxValue;
            status.IsActivated   = isActivated;
            foreach (var s in new LineReader(() => new StringReader(output.Stdout)))
            {
                if (string.IsNullOrWhiteSpace(s))
                    continue;

                // Splits on the first colon only, so a value that itself contains colons, such as
                // "Alias_Name: a:b", keeps "a:b". Lines without any colon are skipped.
                var parts = s.Split(new[] { ':' }, 2);
                if (parts.Length < 2)
                    continue;

                // Keys are matched exactly after trimming. Unknown keys are ignored, and a
                // repeated key overwrites the earlier value.
                switch (parts[0].Trim())
                {
                    case "Client_HostID":
                        // HostId and Alias are stored untranslated, while Status and Domain pass
                        // through TranslateString.
                        status.HostId   = parts[1].Trim();
                        break;
                    case "License_Status":
                        status.Status   = this.TranslateString(parts[1].Trim());
                        break;
                    case "License_Domain":
                        status.Domain   = this.TranslateString(parts[1].Trim());
                        break;
                    case "Expiration":
                        status.Expiration = ParseDate(parts[1].Trim());
                        break;
                    case "Maintenance_Expiration":
                        status.EndOfUpdates = ParseDate(parts[1].Trim());
                        break;
                    case "Alias_Name":
                        status.Alias = parts[1].Trim();
                        break;
                    case "Error_Code":
                        // The code text is parsed with 0 as the fallback value and turned into a
                        // message by Error.GetMessage, so Error holds text, not the number.
                        status.Error = Error.GetMessage(
                            IntHelper.ParseOrDefault(parts[1].Trim(), 0));
                        break;
                }
            }

            return status;
        }

        /// <summary>Activates the license.</summary>
        public async Task ActivateLicenseAsync(string licenseKey, bool elevate = false)
        {
            // The key is trimmed before being passed after "-k". A null key throws here, before
            // the tool runs.
            var args    = this.GetArgs(new[] { "activate", "-k", licenseKey.Trim(), "-l" });
            // The elevate flag is handed to CommandLine.RunViaShellAsync. Unlike the status query,
            // only an exit code comes back, with no output text.
            int result  = await CommandLine.RunViaShellAsync(this.ExecutablePath, args, elevate);
            ThrowOnError(Strings.MessageFailedActivate, result);
        }

        /// <summary>Activates the license using a given license key, then returns the generated response as a string.</summary>
        public async Task<string> ActivateLicenseOfflineAsync(string licenseKey)
        {
            // GetTempFileName creates an empty file, and its path is given to the tool after "-f"
            // to receive the output.
            string tempFile = Path.GetTempFileName();
            try
            {
                var args    = this.GetArgs(new[] { "activate", "-o", "-l", "-k", licenseKey.Trim(), "-f", tempFile });
                int code    = await CommandLine.RunViaShellAsync(this.ExecutablePath, args, false);
                ThrowOnError(Strings.MessageFailedActivate, code);

                // This runs only when ThrowOnError did not throw, and it returns the whole file
                // content as the result.
                return File.ReadAllText(tempFile);
            }
            finally
            {
                // Deletion runs on success and on failure. Any error while deleting is swallowed,
                // so it cannot replace the returned text or the exception already in flight.
                try
                {
                    File.Delete(tempFile);
                }
                catch { }
            }
        }

        /// <summary>Deactivates the license.</summary>
        public async Task DeactivateLicenseAsync(bool elevate = false)
        {
            var args    = this.GetArgs(new[] { "deactivate", "--light" });
            int result  = await CommandLine.RunViaShellAsync(this.ExecutablePath, args, elevate);
            ThrowOnError(Strings.MessageFailedDeactivate, result);
        }

        /// <summary>Deactivates the license offline and returns a deactivation request token.</summary>
        public async Task<string> DeactivateLicenseOfflineAsync(bool elevate = false)
        {
            // Same temporary-file pattern as ActivateLicenseOfflineAsync, but here the caller can
            // request elevation.
            string tempFile = Path.GetTempFileName();
            try
            {
                var args    = this.GetArgs(new[] { "deactivate", "-o", "-l", "-f", tempFile });
                int code    = await CommandLine.RunViaShellAsync(this.ExecutablePath, args, elevate);
                ThrowOnError(Strings.MessageFailedDeactivate, code);

                return File.ReadAllText(tempFile);
            }
            finally
            {
                try
                {
                    File.Delete(tempFile);
                }
                catch { }
            }
        }

        /// <summary>Refreshes the license.</summary>
        public async Task RefreshLicenseAsync(bool elevate = false)
        {
            var args    = this.GetArgs(new[] { "refresh", "--light" });
            int result  = await CommandLine.RunViaShellAsync(this.ExecutablePath, args, elevate);
            ThrowOnError(Strings.MessageFailedRefresh, result);
        }

        /// <summary>Imports a license response file.</summary>
        public async Task ImportLicenseAsync(string filePath, bool elevate = false)
        {
            // The file path is passed unchanged, untrimmed, after "-f".
            var args    = this.GetArgs(new[] { "import", "-l", "-f", filePath });
            int result  = await CommandLine.RunViaShellAsync(this.ExecutablePath, args, elevate);
            ThrowOnError(Strings.MessageFailedImport, result);
        }

        /// <summary>
        /// Exit code 0 returns silently and any other code throws. The message is the operation
        /// text, the separator string, then Error.GetMessage(exitCode). Communication errors are
        /// checked before elevation ones, so a code matched by both becomes a
        /// CommunicationException. Codes matching neither raise a plain Exception.
        /// </summary>
        private static void ThrowOnError(string operation, int exitCode)
        {
            if (exitCode != 0)
            {
                string baseMessage = operation + Strings.ColonSeparator + Error.GetMessage(exitCode);
                if (Error.IsCommunicationError(exitCode))
                    throw new CommunicationException(baseMessage);
                else if (Error.IsElevationRequired(exitCode))
                    throw new ElevationRequiredException(baseMessage);
                else
                    throw new Exception(baseMessage);
            }
        }

        /// <summary>
        /// Accepts only the exact "yyyy-MM-dd" form in the invariant culture. Any other text,
        /// including null or an added time part, returns DateTime.MinValue instead of throwing.
        /// </summary>
        private static DateTime ParseDate(string dateString)
        {
            try
            {
                return DateTime.ParseExact(dateString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
            }
            catch
            {
                return DateTime.MinValue;
            }
        }

        /// <summary>
        /// Returns the caller's sequence unchanged when Excel may not run. Otherwise it copies the
        /// sequence into a new list with "--excel" appended as the last argument.
        /// </summary>
        private IEnumerable<string> GetArgs(IEnumerable<string> args)
        {
            if (!this.IsExcelAllowedToRun)
                return args;

            var list = new List<string>(args);
            list.Add("--excel");
            return list;
        }
    }

    /// <summary>
    /// Thrown by ThrowOnError when Error.IsElevationRequired matches the exit code, so callers can
    /// tell this case apart from other failures.
    /// </summary>
    public class ElevationRequiredException : Exception
    {
        public ElevationRequiredException(string message) : base(message) { }
    }

    /// <summary>
    /// Thrown by ThrowOnError for exit codes that Error.IsCommunicationError matches.
    /// </summary>
    public class CommunicationException : Exception
    {
        public CommunicationException(string message) : base(message) { }
    }
}
