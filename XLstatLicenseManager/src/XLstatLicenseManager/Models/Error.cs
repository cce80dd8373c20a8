/*
 * Maps the command tool's exit codes to localized messages and marks which of them are
 * communication or elevation failures. GetMessage turns a code into a Strings resource name
 * through the names table and reads that resource in Strings.Culture at call time, so messages
 * follow the culture set when they are asked for. Any code without an entry, such as 0 or 77,
 * gives ErrorUnknown.
 */
using System.Collections.Generic;
using XLstatLicenseManager.Localization;

namespace XLstatLicenseManager.Models
{
    /// <summary>The exit codes of the licence command tool and their messages.</summary>
    public static class Error
    {
        /// <summary>
        /// These values must match the exit codes the tool returns; for example, RuleTests treats
        /// exit code 9 (NoLicense) as a machine that is not activated.
        /// </summary>
        public const int Internal = 1, InvalidKey = 2, Comm = 3, CommProxy = 4, CommTls = 5, AdminRequired = 6,
                         AccessDenied = 7, AlreadyActivated = 8, NoLicense = 9, NotFound = 10, InvalidResponseFile = 11,
                         LicenseExpired = 12, LicenseRevoked = 13, LicenseSuspended = 14, LimitReached = 15,
                         MaintenanceExpired = 16, HardwareChange = 17, InvalidTime = 18, TamperDetected = 19,
                         ClientDenied = 20, FeatureDenied = 21, InvalidServerLicense = 22, ExcelRunning = 23,
                         OutOfMemory = 24, TryAgain = 25;

        /// <summary>
        /// The values are resource names made with nameof, so a renamed Strings property breaks the
        /// build instead of the lookup; a constant left out of this table gets ErrorUnknown.
        /// </summary>
        static readonly Dictionary<int, string> names = new Dictionary<int, string>
        {
            [Internal] = nameof(Strings.ErrorInternal), [InvalidKey] = nameof(Strings.ErrorInvalidKey),
            [Comm] = nameof(Strings.ErrorComm), [CommProxy] = nameof(Strings.ErrorCommProxy),
            [CommTls] = nameof(Strings.ErrorCommTls), [AdminRequired] = nameof(Strings.ErrorAdminRequired),
            [AccessDenied] = nameof(Strings.ErrorAccessDenied), [AlreadyActivated] = nameof(Strings.ErrorAlreadyActivated),
            [NoLicense] = nameof(Strings.ErrorNoLicense), [NotFound] = nameof(Strings.ErrorNotFound),
            [InvalidResponseFile] = nameof(Strings.ErrorInvalidResponseFile), [LicenseExpired] = nameof(Strings.ErrorLicenseExpired),
            [LicenseRevoked] = nameof(Strings.ErrorLicenseRevoked), [LicenseSuspended] = nameof(Strings.ErrorLicenseSuspended),
            [LimitReached] = nameof(Strings.ErrorLimitReached), [MaintenanceExpired] = nameof(Strings.ErrorMaintenanceExpired),
            [HardwareChange] = nameof(Strings.ErrorHardwareChange), [InvalidTime] = nameof(Strings.ErrorInvalidTime),
            [TamperDetected] = nameof(Strings.ErrorTamperDetected), [ClientDenied] = nameof(Strings.ErrorClientDenied),
            [FeatureDenied] = nameof(Strings.ErrorFeatureDenied), [InvalidServerLicense] = nameof(Strings.ErrorInvalidServerLicense),
            [ExcelRunning] = nameof(Strings.ErrorExcelRunning), [OutOfMemory] = nameof(Strings.ErrorOutOfMemory),
            [TryAgain] = nameof(Strings.ErrorTryAgain),
        };

        /// <summary>The localized message of an exit code; an unknown code gives ErrorUnknown.</summary>
        public static string GetMessage(int exitCode) =>
            Strings.ResourceManager.GetString(names.TryGetValue(exitCode, out var name) ? name : nameof(Strings.ErrorUnknown), Strings.Culture);

        public static bool IsCommunicationError(int exitCode) =>
            exitCode == Comm || exitCode == CommProxy || exitCode == CommTls;

        /// <summary>
        /// Only 6 counts; AccessDenied (7) does not ask for elevation.
        /// </summary>
        public static bool IsElevationRequired(int exitCode) => exitCode == AdminRequired;
    }
}
