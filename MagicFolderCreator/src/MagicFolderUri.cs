using System.IO;

namespace MagicFolderCreator
{
	/// <summary>
	/// One entry of a magic folder: a web page when the path has a scheme ("http://..."), a folder
	/// when it is an existing directory or has no extension, else a file.
	/// </summary>
	public class MagicFolderUri
	{
		private string path_;
		private string title_;
		private string oldPath_;
		private string type_;

		public string Path { get { return path_; } }
		public string Title { get { return title_; } }
		public string OldPath { get { return oldPath_; } }
		public string Type { get { return type_; } }

		public MagicFolderUri(string path) : this(path, "", null)
		{
		}

		public MagicFolderUri(string path, string title) : this(path, title, null)
		{
		}

		public MagicFolderUri(string path, string title, string oldpath)
		{
			path_ = path;
			title_ = (title == null) ? "" : title;
			oldPath_ = oldpath;
			if (path.IndexOf("://") > 0)
				type_ = MagicFolder.WebType;
			else if (Directory.Exists(path) || System.IO.Path.GetExtension(path) == "")
				type_ = MagicFolder.FolderType;
			else
				type_ = MagicFolder.FileType;
		}
	}
}
