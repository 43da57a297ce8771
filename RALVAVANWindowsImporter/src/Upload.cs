/*
 * Starts an upload of an XML report for an account. The constructor hands the caller's
 * stop-request and stopped events to UploadToRalvavan's static fields, FolderOnly sets its
 * folders-only flag, and Run performs the send on the calling thread.
 */
using System.Threading;

using System.Windows.Forms;




namespace RALVAVAN.WindowsImporter
{
	internal class Upload
	{
		string xmlfile = "";
		string account = "";

		public Upload(string xmlfile_, string account_, ManualResetEvent eventStop, ManualResetEvent eventStopped)
		{
			xmlfile = xmlfile_;
			account = account_;
			MagicFolderCreator.UploadToRalvavan.StopUploading = eventStop;
			MagicFolderCreator.UploadToRalvavan.UploadingHasStopped = eventStopped;
		}
		public void Run()
		{
			MagicFolderCreator.UploadToRalvavan.Send(xmlfile, account);
		}
		public void FolderOnly(bool Yes)
		{
			MagicFolderCreator.UploadToRalvavan.uploadFoldersOnly = Yes;
		}
	}
}
