namespace HazMat.Clients.UI
{
	/// <summary>
	/// Values of the pickers' DisplayStyle: 1 shows the code before the description
	/// (ValueDescription), any value but 0 and 1 the description alone.
	/// </summary>
	public static class DisplayType
	{
		public const int WasteCode = 1;
		public const int Description = 2;
	}
}
