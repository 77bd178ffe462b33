/*
 * Resolves localized strings from the embedded resource set in the device culture, which is
 * fetched through the dependency service, and falls back to text built from the key when no
 * translation exists.
 */
using System.Reflection;
using System.Resources;
using Xamarin.Forms;
using System.Globalization;


namespace HazMat.Clients.Portable
{

	public class Localize
	{
		static readonly CultureInfo ci;
		static Localize()
		{
			// Read once when the type is first used, and every later lookup uses this culture.
			ci = DependencyService.Get<ILocalize>().GetCurrentCultureInfo();
		}

		public static CultureInfo getCultureInfo()
		{
			return ci;
		}

		public static CultureInfo CurrentCultureInfo => ci;

		/// <summary>The pages pass the current culture, the one that GetString reads in.</summary>
		public static string GetString(string key, CultureInfo culture) => GetString(key);

		public static string GetString(string key, string comment = "")
		{
			var temp = new ResourceManager("HazMat.Clients.Portable.AppResources.Resources", typeof(Localize).GetTypeInfo().Assembly);
            bool success = true;
			string result = "";
            string Key = key;
            try
            {
                result = temp.GetString(Key, ci);
            }
            catch (System.Exception)
            {
                success = false;
            }
			// A missing key or a failed lookup falls back to the key itself, e.g. "Save_Button"
			// becomes "Save ".
			if(result == null || !success)
				result = LocalizeTranslateAsKey.GetTranslationAsKey(key);
			return result;
		}
	}
}
