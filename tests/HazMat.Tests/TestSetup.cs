using System;
using System.IO;
using System.Runtime.CompilerServices;

namespace HazMat.Tests
{
    static class TestSetup
    {
        /// <summary>Each test run keeps its settings in a file of its own.</summary>
        public static readonly string SettingsFile = Path.Combine(Path.GetTempPath(), "hazmat-tests-" + Guid.NewGuid().ToString("N"), "settings.json");

        [ModuleInitializer]
        internal static void Init()
        {
            Environment.SetEnvironmentVariable("HAZMAT_SETTINGS", SettingsFile);
        }
    }
}
