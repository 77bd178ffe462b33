// Stand-in for ModernHttpClient (not served by any registry), written for this project. On a
// phone it hands HTTP to the platform's own network stack; here .NET's HttpClientHandler does it.
using System.Net.Http;

namespace ModernHttpClient
{
    public class NativeMessageHandler : HttpClientHandler
    {
    }
}
