namespace XLstatLicenseManager.Localization {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class Strings {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Strings() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("XLstatLicenseManager.Localization.Strings", typeof(Strings).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string ActionActivateLicense {
            get {
                return ResourceManager.GetString("ActionActivateLicense", resourceCulture);
            }
        }
        
        public static string ActionBrowse {
            get {
                return ResourceManager.GetString("ActionBrowse", resourceCulture);
            }
        }
        
        public static string ActionDeactivateLicense {
            get {
                return ResourceManager.GetString("ActionDeactivateLicense", resourceCulture);
            }
        }
        
        public static string ActionOK {
            get {
                return ResourceManager.GetString("ActionOK", resourceCulture);
            }
        }
        
        public static string ActionRefresh {
            get {
                return ResourceManager.GetString("ActionRefresh", resourceCulture);
            }
        }
        
        public static string ActionRefreshLicense {
            get {
                return ResourceManager.GetString("ActionRefreshLicense", resourceCulture);
            }
        }
        
        public static string ActionRequestTrial {
            get {
                return ResourceManager.GetString("ActionRequestTrial", resourceCulture);
            }
        }
        
        public static string ColonSeparator {
            get {
                return ResourceManager.GetString("ColonSeparator", resourceCulture);
            }
        }
        
        public static string ErrorAccessDenied {
            get {
                return ResourceManager.GetString("ErrorAccessDenied", resourceCulture);
            }
        }
        
        public static string ErrorAdminRequired {
            get {
                return ResourceManager.GetString("ErrorAdminRequired", resourceCulture);
            }
        }
        
        public static string ErrorAlreadyActivated {
            get {
                return ResourceManager.GetString("ErrorAlreadyActivated", resourceCulture);
            }
        }
        
        public static string ErrorClientDenied {
            get {
                return ResourceManager.GetString("ErrorClientDenied", resourceCulture);
            }
        }
        
        public static string ErrorComm {
            get {
                return ResourceManager.GetString("ErrorComm", resourceCulture);
            }
        }
        
        public static string ErrorCommProxy {
            get {
                return ResourceManager.GetString("ErrorCommProxy", resourceCulture);
            }
        }
        
        public static string ErrorCommTls {
            get {
                return ResourceManager.GetString("ErrorCommTls", resourceCulture);
            }
        }
        
        public static string ErrorExcelRunning {
            get {
                return ResourceManager.GetString("ErrorExcelRunning", resourceCulture);
            }
        }
        
        public static string ErrorFeatureDenied {
            get {
                return ResourceManager.GetString("ErrorFeatureDenied", resourceCulture);
            }
        }
        
        public static string ErrorHardwareChange {
            get {
                return ResourceManager.GetString("ErrorHardwareChange", resourceCulture);
            }
        }
        
        public static string ErrorInternal {
            get {
                return ResourceManager.GetString("ErrorInternal", resourceCulture);
            }
        }
        
        public static string ErrorInvalidKey {
            get {
                return ResourceManager.GetString("ErrorInvalidKey", resourceCulture);
            }
        }
        
        public static string ErrorInvalidResponseFile {
            get {
                return ResourceManager.GetString("ErrorInvalidResponseFile", resourceCulture);
            }
        }
        
        public static string ErrorInvalidServerLicense {
            get {
                return ResourceManager.GetString("ErrorInvalidServerLicense", resourceCulture);
            }
        }
        
        public static string ErrorInvalidTime {
            get {
                return ResourceManager.GetString("ErrorInvalidTime", resourceCulture);
            }
        }
        
        public static string ErrorLicenseExpired {
            get {
                return ResourceManager.GetString("ErrorLicenseExpired", resourceCulture);
            }
        }
        
        public static string ErrorLicenseRevoked {
            get {
                return ResourceManager.GetString("ErrorLicenseRevoked", resourceCulture);
            }
        }
        
        public static string ErrorLicenseSuspended {
            get {
                return ResourceManager.GetString("ErrorLicenseSuspended", resourceCulture);
            }
        }
        
        public static string ErrorLimitReached {
            get {
                return ResourceManager.GetString("ErrorLimitReached", resourceCulture);
            }
        }
        
        public static string ErrorMaintenanceExpired {
            get {
                return ResourceManager.GetString("ErrorMaintenanceExpired", resourceCulture);
            }
        }
        
        public static string ErrorNoLicense {
            get {
                return ResourceManager.GetString("ErrorNoLicense", resourceCulture);
            }
        }
        
        public static string ErrorNotFound {
            get {
                return ResourceManager.GetString("ErrorNotFound", resourceCulture);
            }
        }
        
        public static string ErrorOutOfMemory {
            get {
                return ResourceManager.GetString("ErrorOutOfMemory", resourceCulture);
            }
        }
        
        public static string ErrorTamperDetected {
            get {
                return ResourceManager.GetString("ErrorTamperDetected", resourceCulture);
            }
        }
        
        public static string ErrorTrialAlreadyUsed {
            get {
                return ResourceManager.GetString("ErrorTrialAlreadyUsed", resourceCulture);
            }
        }
        
        public static string ErrorTrialFields {
            get {
                return ResourceManager.GetString("ErrorTrialFields", resourceCulture);
            }
        }
        
        public static string ErrorTrialMail {
            get {
                return ResourceManager.GetString("ErrorTrialMail", resourceCulture);
            }
        }
        
        public static string ErrorTrialServer {
            get {
                return ResourceManager.GetString("ErrorTrialServer", resourceCulture);
            }
        }
        
        public static string ErrorTrialUsed {
            get {
                return ResourceManager.GetString("ErrorTrialUsed", resourceCulture);
            }
        }
        
        public static string ErrorTryAgain {
            get {
                return ResourceManager.GetString("ErrorTryAgain", resourceCulture);
            }
        }
        
        public static string ErrorUnknown {
            get {
                return ResourceManager.GetString("ErrorUnknown", resourceCulture);
            }
        }
        
        public static string ListTrialOther {
            get {
                return ResourceManager.GetString("ListTrialOther", resourceCulture);
            }
        }
        
        public static string ListTrialResearcher {
            get {
                return ResourceManager.GetString("ListTrialResearcher", resourceCulture);
            }
        }
        
        public static string ListTrialSociety {
            get {
                return ResourceManager.GetString("ListTrialSociety", resourceCulture);
            }
        }
        
        public static string ListTrialStudent {
            get {
                return ResourceManager.GetString("ListTrialStudent", resourceCulture);
            }
        }
        
        public static string MessageActivated {
            get {
                return ResourceManager.GetString("MessageActivated", resourceCulture);
            }
        }
        
        public static string MessageActivatedRestart {
            get {
                return ResourceManager.GetString("MessageActivatedRestart", resourceCulture);
            }
        }
        
        public static string MessageDeactivated {
            get {
                return ResourceManager.GetString("MessageDeactivated", resourceCulture);
            }
        }
        
        public static string MessageDeactivatedRestart {
            get {
                return ResourceManager.GetString("MessageDeactivatedRestart", resourceCulture);
            }
        }
        
        public static string MessageEnterKey {
            get {
                return ResourceManager.GetString("MessageEnterKey", resourceCulture);
            }
        }
        
        public static string MessageFailedActivate {
            get {
                return ResourceManager.GetString("MessageFailedActivate", resourceCulture);
            }
        }
        
        public static string MessageFailedDeactivate {
            get {
                return ResourceManager.GetString("MessageFailedDeactivate", resourceCulture);
            }
        }
        
        public static string MessageFailedImport {
            get {
                return ResourceManager.GetString("MessageFailedImport", resourceCulture);
            }
        }
        
        public static string MessageFailedRefresh {
            get {
                return ResourceManager.GetString("MessageFailedRefresh", resourceCulture);
            }
        }
        
        public static string MessageFailedStatus {
            get {
                return ResourceManager.GetString("MessageFailedStatus", resourceCulture);
            }
        }
        
        public static string MessageNoInstall {
            get {
                return ResourceManager.GetString("MessageNoInstall", resourceCulture);
            }
        }
        
        public static string MessageNoXlc {
            get {
                return ResourceManager.GetString("MessageNoXlc", resourceCulture);
            }
        }
        
        public static string MessageSelectFile {
            get {
                return ResourceManager.GetString("MessageSelectFile", resourceCulture);
            }
        }
        
        public static string TitleMain {
            get {
                return ResourceManager.GetString("TitleMain", resourceCulture);
            }
        }
        
        public static string UiActivationMethod {
            get {
                return ResourceManager.GetString("UiActivationMethod", resourceCulture);
            }
        }
        
        public static string UiAfterDeactivation {
            get {
                return ResourceManager.GetString("UiAfterDeactivation", resourceCulture);
            }
        }
        
        public static string UiAlias {
            get {
                return ResourceManager.GetString("UiAlias", resourceCulture);
            }
        }
        
        public static string UiAsterix {
            get {
                return ResourceManager.GetString("UiAsterix", resourceCulture);
            }
        }
        
        public static string UiAuthMail {
            get {
                return ResourceManager.GetString("UiAuthMail", resourceCulture);
            }
        }
        
        public static string UiAuthPhone {
            get {
                return ResourceManager.GetString("UiAuthPhone", resourceCulture);
            }
        }
        
        public static string UiAutomaticOnline {
            get {
                return ResourceManager.GetString("UiAutomaticOnline", resourceCulture);
            }
        }
        
        public static string UiBe {
            get {
                return ResourceManager.GetString("UiBe", resourceCulture);
            }
        }
        
        public static string UiBrowseResponse {
            get {
                return ResourceManager.GetString("UiBrowseResponse", resourceCulture);
            }
        }
        
        public static string UiButtonRequestTrial {
            get {
                return ResourceManager.GetString("UiButtonRequestTrial", resourceCulture);
            }
        }
        
        public static string UiCopyRequest {
            get {
                return ResourceManager.GetString("UiCopyRequest", resourceCulture);
            }
        }
        
        public static string UiCountry {
            get {
                return ResourceManager.GetString("UiCountry", resourceCulture);
            }
        }
        
        public static string UiDomain {
            get {
                return ResourceManager.GetString("UiDomain", resourceCulture);
            }
        }
        
        public static string UiEndOfUpdates {
            get {
                return ResourceManager.GetString("UiEndOfUpdates", resourceCulture);
            }
        }
        
        public static string UiError {
            get {
                return ResourceManager.GetString("UiError", resourceCulture);
            }
        }
        
        public static string UiExpiration {
            get {
                return ResourceManager.GetString("UiExpiration", resourceCulture);
            }
        }
        
        public static string UiFirstName {
            get {
                return ResourceManager.GetString("UiFirstName", resourceCulture);
            }
        }
        
        public static string UiHostId {
            get {
                return ResourceManager.GetString("UiHostId", resourceCulture);
            }
        }
        
        public static string UiLastName {
            get {
                return ResourceManager.GetString("UiLastName", resourceCulture);
            }
        }
        
        public static string UiLicenseActivation {
            get {
                return ResourceManager.GetString("UiLicenseActivation", resourceCulture);
            }
        }
        
        public static string UiLicenseKey {
            get {
                return ResourceManager.GetString("UiLicenseKey", resourceCulture);
            }
        }
        
        public static string UiLicenseManagement {
            get {
                return ResourceManager.GetString("UiLicenseManagement", resourceCulture);
            }
        }
        
        public static string UiLicenseStatus {
            get {
                return ResourceManager.GetString("UiLicenseStatus", resourceCulture);
            }
        }
        
        public static string UiMail {
            get {
                return ResourceManager.GetString("UiMail", resourceCulture);
            }
        }
        
        public static string UiManualOffline {
            get {
                return ResourceManager.GetString("UiManualOffline", resourceCulture);
            }
        }
        
        public static string UiOpenWebsite {
            get {
                return ResourceManager.GetString("UiOpenWebsite", resourceCulture);
            }
        }
        
        public static string UiOrg {
            get {
                return ResourceManager.GetString("UiOrg", resourceCulture);
            }
        }
        
        public static string UiPasteCode {
            get {
                return ResourceManager.GetString("UiPasteCode", resourceCulture);
            }
        }
        
        public static string UiPhone {
            get {
                return ResourceManager.GetString("UiPhone", resourceCulture);
            }
        }
        
        public static string UiPosition {
            get {
                return ResourceManager.GetString("UiPosition", resourceCulture);
            }
        }
        
        public static string UiStatus {
            get {
                return ResourceManager.GetString("UiStatus", resourceCulture);
            }
        }
        
        public static string UiStatusDomainAcademic {
            get {
                return ResourceManager.GetString("UiStatusDomainAcademic", resourceCulture);
            }
        }
        
        public static string UiStatusDomainClassroom {
            get {
                return ResourceManager.GetString("UiStatusDomainClassroom", resourceCulture);
            }
        }
        
        public static string UiStatusDomainCompany {
            get {
                return ResourceManager.GetString("UiStatusDomainCompany", resourceCulture);
            }
        }
        
        public static string UiStatusDomainEditor {
            get {
                return ResourceManager.GetString("UiStatusDomainEditor", resourceCulture);
            }
        }
        
        public static string UiStatusDomainLargeCampus {
            get {
                return ResourceManager.GetString("UiStatusDomainLargeCampus", resourceCulture);
            }
        }
        
        public static string UiStatusDomainOther {
            get {
                return ResourceManager.GetString("UiStatusDomainOther", resourceCulture);
            }
        }
        
        public static string UiStatusDomainSmallCampus {
            get {
                return ResourceManager.GetString("UiStatusDomainSmallCampus", resourceCulture);
            }
        }
        
        public static string UiStatusDomainStudent {
            get {
                return ResourceManager.GetString("UiStatusDomainStudent", resourceCulture);
            }
        }
        
        public static string UiStatusDomainTrial {
            get {
                return ResourceManager.GetString("UiStatusDomainTrial", resourceCulture);
            }
        }
        
        public static string UiStatusMiscNo {
            get {
                return ResourceManager.GetString("UiStatusMiscNo", resourceCulture);
            }
        }
        
        public static string UiStatusMiscUnknown {
            get {
                return ResourceManager.GetString("UiStatusMiscUnknown", resourceCulture);
            }
        }
        
        public static string UiStatusMiscUnlimited {
            get {
                return ResourceManager.GetString("UiStatusMiscUnlimited", resourceCulture);
            }
        }
        
        public static string UiStatusMiscYes {
            get {
                return ResourceManager.GetString("UiStatusMiscYes", resourceCulture);
            }
        }
        
        public static string UiStatusModeCampusSession {
            get {
                return ResourceManager.GetString("UiStatusModeCampusSession", resourceCulture);
            }
        }
        
        public static string UiStatusModeCampusWorkstation {
            get {
                return ResourceManager.GetString("UiStatusModeCampusWorkstation", resourceCulture);
            }
        }
        
        public static string UiStatusModeNetworkClient {
            get {
                return ResourceManager.GetString("UiStatusModeNetworkClient", resourceCulture);
            }
        }
        
        public static string UiStatusModeSinglenode {
            get {
                return ResourceManager.GetString("UiStatusModeSinglenode", resourceCulture);
            }
        }
        
        public static string UiStatusTextError {
            get {
                return ResourceManager.GetString("UiStatusTextError", resourceCulture);
            }
        }
        
        public static string UiStatusTextRegisteredExpiring {
            get {
                return ResourceManager.GetString("UiStatusTextRegisteredExpiring", resourceCulture);
            }
        }
        
        public static string UiStatusTextRegisteredPerpetual {
            get {
                return ResourceManager.GetString("UiStatusTextRegisteredPerpetual", resourceCulture);
            }
        }
        
        public static string UiStatusTextUnregisteredExpired {
            get {
                return ResourceManager.GetString("UiStatusTextUnregisteredExpired", resourceCulture);
            }
        }
        
        public static string UiStatusTextUnregisteredFree {
            get {
                return ResourceManager.GetString("UiStatusTextUnregisteredFree", resourceCulture);
            }
        }
        
        public static string UiStatusTextUnregisteredPerpetual {
            get {
                return ResourceManager.GetString("UiStatusTextUnregisteredPerpetual", resourceCulture);
            }
        }
        
        public static string UiStep1Code {
            get {
                return ResourceManager.GetString("UiStep1Code", resourceCulture);
            }
        }
        
        public static string UiStep2Website {
            get {
                return ResourceManager.GetString("UiStep2Website", resourceCulture);
            }
        }
        
        public static string UiStep3Import {
            get {
                return ResourceManager.GetString("UiStep3Import", resourceCulture);
            }
        }
        
        public static string UiStep3Validate {
            get {
                return ResourceManager.GetString("UiStep3Validate", resourceCulture);
            }
        }
        
        public static string UiTrialConsentment {
            get {
                return ResourceManager.GetString("UiTrialConsentment", resourceCulture);
            }
        }
        
        public static string UiTrialMessage {
            get {
                return ResourceManager.GetString("UiTrialMessage", resourceCulture);
            }
        }
        
        public static string UiTrialRgpd {
            get {
                return ResourceManager.GetString("UiTrialRgpd", resourceCulture);
            }
        }
        
        public static string UiUserId {
            get {
                return ResourceManager.GetString("UiUserId", resourceCulture);
            }
        }
    }
}
