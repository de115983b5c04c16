/*
 * Registers the licence key with Syncfusion's licence provider and writes trace messages before
 * and after the call.
 */
using System;
using System.Diagnostics;
using Syncfusion.Licensing;
using Syncfusion.Windows.Shared;

namespace UINext.Views
{
    static class SyncFusionLicenceChecker
    {
        private const String SyncfusionLicenseKey = "YOUR_SYNCFUSION_LICENSE_KEY";
        public static void CheckSyncfusionLicence() {
            Trace.WriteLine("checking the syncfusion licence");
            SyncfusionLicenseProvider.RegisterLicense(SyncfusionLicenseKey);
            Trace.WriteLine("checked the syncfusion licence");
        }
    }
}
