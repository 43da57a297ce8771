using System;

namespace RalvavanRemoteInterface
{
    /// <summary>
    /// Remote calls served by the Ralvavan Notebook (BelreTra) on NoteRemotingPort.
    /// </summary>
    public interface BelreTraInterface
    {
        // load the given note page in the notebook window
        void loadNotePage(string url);
        // close the notebook application
        void exitNote();
    }

    /// <summary>
    /// Remote calls served by the Ralvavan browser (ObroNix) on BrowserRemotingPort.
    /// </summary>
    public interface ObroNixInterface
    {
        // bring the browser window up
        void popUp(bool flag);
        // look up the item described by "type=..,localid=..,globalid=.."
        void inquiry(string item);
    }

    /// <summary>
    /// The fixed local ports of the remoting services.
    /// </summary>
    public class RemotingClass
    {
        public static int NoteRemotingPort = 8737;
        public static int BrowserRemotingPort = 8738;

        public RemotingClass()
        {
        }
    }

    /// <summary>
    /// Remote object of the notebook: each call raises the matching static event, which the note window handles.
    /// </summary>
    public class NoteRemotable : MarshalByRefObject, BelreTraInterface
    {
        public delegate void LoadNoteDelegate(string url);
        public delegate void NoteExitDelegate();

        public static event LoadNoteDelegate loadNote;
        public static event NoteExitDelegate killNote;

        public void loadNotePage(string url)
        {
            if (loadNote != null)
                loadNote(url);
        }

        public void exitNote()
        {
            if (killNote != null)
                killNote();
        }
    }
}
