/*
 * Plain data holder that XLC.GetStatusAsync fills from the tool's output. Expiration and
 * EndOfUpdates start at DateTime.MaxValue there, and Error holds a message text, not a code.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using Utils;

namespace XLstatLicenseManager.Models
{
    public class LicenseStatusModel
    {
        public bool     IsActivated     { get; set; }
        public string   HostId          { get; set; }
        public string   Status          { get; set; }
        public string   Domain          { get; set; }
        public DateTime Expiration      { get; set; }
        public DateTime EndOfUpdates    { get; set; }
        public string   Alias           { get; set; }

        public string   Error           { get; set; }
    }
}
