namespace MagicFolderCreator
{
	/// <summary>
	/// One search result: Type is "file", "folder" or "web".
	/// </summary>
	public struct MagicFileType
	{
		public string Path;
		public string Time;
		public string Description;
		public string Type;
	}
}
