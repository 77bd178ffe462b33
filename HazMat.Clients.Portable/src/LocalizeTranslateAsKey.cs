namespace HazMat.Clients.Portable
{
	public class LocalizeTranslateAsKey
	{
		/// <summary>
		/// Returns the key translated to a String as a last case, if a translation has not been found.
		/// Ensures a String is returned. It also removes common terms from the key.
		/// </summary>
		/// <param name="key">String</param>
		/// <returns>String</returns>
		public static string GetTranslationAsKey(string key)
		{
			// Null or blank keys yield an empty string so callers never get null.
			if(key == null || key.Trim() == string.Empty) return "";

			string keyItem = key.ToUpper();

			string result = "";
			// remove 'label' from key
			if (key.Length > 5 && keyItem.EndsWith("LABEL"))
				key = key.Substring(0, key.Length - 5);
			else
			// remove 'entry' from key
			if (key.Length > 5 && keyItem.EndsWith("ENTRY"))
				key = key.Substring(0, key.Length - 5);
			else
			// remove 'title' from keyt
			if (key.Length > 5 && keyItem.EndsWith("TITLE"))
				key = key.Substring(0, key.Length - 5);
			else
			// remove 'button' from key
			if (key.Length > 6 && keyItem.EndsWith("BUTTON"))
				key = key.Substring(0, key.Length - 6);
			else
			// remove 'placeholder' from key
			if (key.Length > 11 && keyItem.EndsWith("PLACEHOLDER"))
				key = key.Substring(0, key.Length - 11);

			// replace underscores with spaces
			try
			{
				// Underscores become spaces, e.g. "Batch_Number" reads "Batch Number".
				result = key.Replace("_", " ");
			}
			catch
			{
				result = key;
			}

			return result;
		}
	}
}
