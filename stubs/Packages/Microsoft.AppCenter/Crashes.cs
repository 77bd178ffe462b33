// Plain stand-in for the App Center crash-reporting service (Microsoft.AppCenter.Crashes, not
// served by any registry): a tracked error is written to the standard error stream.
using System;

namespace Microsoft.AppCenter.Crashes
{
    public static class Crashes
    {
        public static void TrackError(Exception exception)
        {
            Console.Error.WriteLine("Error tracked: " + exception);
        }
    }
}
