/*
 * Holds standard JWT claim keys (expiry, given name, family name, subject) as string constants for
 * looking up token claims.
 */
using Microsoft.WindowsAzure.MobileServices;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
    public static class JwtClaimNames
    {
        public const string Expiration = "exp";
        public const string GivenName = "given_name";
        public const string FamilyName = "family_name";
        public const string Subject = "sub";
    }

}
