using System;
using System.IO;
using System.Threading;
using System.Xml;

namespace FileExtractor
{
	/// <summary>
	/// Running counts raised while a folder tree is scanned.
	/// </summary>
	public class FileExtractorProcessingEventArgs : EventArgs
	{
		public int FilesProcessed;
		public int FoldersProcessed;

		public FileExtractorProcessingEventArgs(int files, int folders)
		{
			FilesProcessed = files;
			FoldersProcessed = folders;
		}
	}

	/// <summary>
	/// Totals of a finished (or stopped) scan and the report it wrote.
	/// </summary>
	public class FileExtractorEventArgs : EventArgs
	{
		public int FoldersProcessed;
		public int FilesProcessed;
		public string XMLFilename;

		public FileExtractorEventArgs(int folders, int files, string xmlFilename)
		{
			FoldersProcessed = folders;
			FilesProcessed = files;
			XMLFilename = xmlFilename;
		}
	}

	/// <summary>
	/// Scans a folder tree into the magic-folder XML report that MagicFolderCreator.UploadToRalvavan.Send
	/// reads: &lt;magicfolders&gt;&lt;folder&gt;&lt;path&gt;folder&lt;/path&gt;&lt;path name="X"&gt;url&lt;/path&gt;&lt;topic&gt;..&lt;/topic&gt;&lt;file&gt;a.txt&lt;/file&gt;&lt;/folder&gt;...
	/// One folder element per folder; its topics are the segments of its own path; an Internet
	/// shortcut (.url) in it also gives a named path with its URL.
	/// </summary>
	public class FileExtractor
	{
		public delegate void ExtractProcessingEventHandler(object sender, FileExtractorProcessingEventArgs args);
		public delegate void ExtractCompletedEventHandler(object sender, FileExtractorEventArgs args);

		public event ExtractProcessingEventHandler Extracting;
		public event ExtractCompletedEventHandler ExtractCompleted;

		/// <summary>
		/// Set to stop a scan; polled once per folder.
		/// </summary>
		static public ManualResetEvent StopUploading = null;
		/// <summary>
		/// Set by a stopped scan before it raises ExtractCompleted.
		/// </summary>
		static public ManualResetEvent UploadingHasStopped = null;
		/// <summary>
		/// When true the report holds no file elements.
		/// </summary>
		static public bool ExtractFoldersOnly = false;

		private int files_;
		private int folders_;
		private bool stopped_;

		public FileExtractor()
		{
		}

		/// <summary>
		/// Scans folder and its subfolders into outputFolder\MagicFolders.xml and returns that path.
		/// </summary>
		public string Extract(string folder, string outputFolder)
		{
			files_ = 0;
			folders_ = 0;
			stopped_ = false;
			Directory.CreateDirectory(outputFolder);
			string xmlFilename = Path.Combine(outputFolder, "MagicFolders.xml");

			XmlTextWriter writer = new XmlTextWriter(xmlFilename, System.Text.Encoding.UTF8);
			try
			{
				writer.WriteStartElement("magicfolders");
				Scan(folder, writer);
				writer.WriteEndElement();
			}
			finally
			{
				writer.Close();
			}

			if (stopped_ == true && UploadingHasStopped != null)
			{
				UploadingHasStopped.Set();
			}
			if (ExtractCompleted != null)
			{
				ExtractCompleted(this, new FileExtractorEventArgs(folders_, files_, xmlFilename));
			}
			return xmlFilename;
		}

		private void Scan(string folder, XmlTextWriter writer)
		{
			if (StopUploading != null && StopUploading.WaitOne(0, false))
			{
				stopped_ = true;
				return;
			}

			string[] files;
			string[] subFolders;
			try
			{
				files = Directory.GetFiles(folder);
				subFolders = Directory.GetDirectories(folder);
			}
			catch (Exception)
			{
				// a folder that may not be read is left out
				return;
			}

			string path = folder;
			if (path != Path.GetPathRoot(path))
			{
				path = path.TrimEnd('\\', '/');
			}

			writer.WriteStartElement("folder");
			writer.WriteElementString("path", path);
			foreach (string file in files)
			{
				if (Path.GetExtension(file).ToLower() == ".url")
				{
					string url = ShortcutUrl(file);
					if (url != null)
					{
						writer.WriteStartElement("path");
						writer.WriteAttributeString("name", Path.GetFileNameWithoutExtension(file));
						writer.WriteString(url);
						writer.WriteEndElement();
					}
				}
			}
			string root = Path.GetPathRoot(path);
			foreach (string segment in path.Substring(root == null ? 0 : root.Length).Split('\\', '/'))
			{
				if (segment != "")
				{
					writer.WriteElementString("topic", segment);
				}
			}
			if (ExtractFoldersOnly == false)
			{
				foreach (string file in files)
				{
					writer.WriteElementString("file", Path.GetFileName(file));
				}
			}
			writer.WriteEndElement();

			folders_++;
			files_ += files.Length;
			if (Extracting != null)
			{
				Extracting(this, new FileExtractorProcessingEventArgs(files_, folders_));
			}

			foreach (string subFolder in subFolders)
			{
				Scan(subFolder, writer);
				if (stopped_ == true)
				{
					return;
				}
			}
		}

		/// <summary>
		/// The URL= line of an Internet shortcut, or null.
		/// </summary>
		private static string ShortcutUrl(string file)
		{
			try
			{
				foreach (string line in File.ReadAllLines(file))
				{
					if (line.StartsWith("URL=", StringComparison.OrdinalIgnoreCase))
					{
						return line.Substring(4).Trim();
					}
				}
			}
			catch (Exception)
			{
			}
			return null;
		}
	}
}
