/*
 * Binds HZP_InstParams records to the shared BaseStore logic, adding only the fixed identifier
 * string returned below.
 */
using Microsoft.WindowsAzure.MobileServices;
using Newtonsoft.Json;
using Xamarin.Forms;
using System.Runtime.CompilerServices;
namespace HazMat.DataStore.Azure
{
    public class HZP_InstParamsStore : BaseStore<HazMat.DataObjects.HZP_InstParams>, HazMat.DataStore.Abstractions.IHZP_InstParamsStore
    {
        public override string identifier
        {
            get
            {
                // Matches the data type's name exactly; any change alters the identifier the base
                // store receives.
                return "HZP_InstParams";
            }
        }
    }
}
