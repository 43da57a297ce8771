/*
 * Starts the note window or hands the note to an instance that is already running. It reads the
 * server location from the registry, takes any "noteid=" text from the first argument and builds
 * the notes.aspx address from both. A named mutex decides which path runs: the holder shows the
 * form, and any other instance sends the address over .NET Remoting to the running one and exits.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using Ralvavan.Config;

namespace BelreTra
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        /// 
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            string noteId = "";
            string serverLocation = Ralvavan.Config.Registry2.GetValue(@"Software\Ralvavan\PCSecretary", @"ServerLocation");
            // create the parameter in the URL             
            if (args.Length != 0)
            {
                if (args[0] != "")
                {
                    if (args[0].ToLower().IndexOf("noteid=") > -1)
                    {
                        // The match ignores case but the substring comes from the unchanged
                        // argument, so "open:NoteId=42" yields "NoteId=42", which becomes the
                        // query "notes.aspx?NoteId=42"; without a match noteId stays empty and the
                        // query is blank.
                        int start = args[0].ToLower().IndexOf("noteid=");
                        int length = args[0].Length - start;
                        noteId = args[0].Substring(start, length);
                    }
                }
            }
            
            // set the notelocation to the default path. set noteId is used to initialize the note page
            Form1 myForm = new Form1();
            myForm.setNoteID(noteId);
            myForm.loadPage(serverLocation + "notes.aspx?" + noteId);

            string id = "935C7FF0-AD21-4D90-919D-C873C69BB606";
            bool isFirstInstance;
            // Requests initial ownership, which the thread gets only when this call creates the
            // mutex.
            Mutex mutex = new Mutex(true, id, out isFirstInstance);

            try
            {
                // The creating instance already owns the mutex, so this succeeds at once; a later
                // instance waits up to one second and then takes the remoting path.
                if (mutex.WaitOne(1000, false))
                {
                    Application.Run(myForm);
                }
                else
                {
                    // The port and "/loadNote" endpoint must match what the running instance
                    // listens on.
                    RalvavanRemoteInterface.BelreTraInterface belreTraRemote = 
                        (RalvavanRemoteInterface.BelreTraInterface)Activator.GetObject(
                                typeof(RalvavanRemoteInterface.BelreTraInterface),
                                "tcp://localhost:" + RalvavanRemoteInterface.RemotingClass.NoteRemotingPort + "/loadNote");
                    if (belreTraRemote == null)
                    {
                        MessageBox.Show("Failed to send note to Ralvavan Notebook Application. Error#:BelreTra 0801231213");
                    }
                    else
                    {
                        belreTraRemote.loadNotePage(serverLocation + "notes.aspx?" + noteId);
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception in the try block, including a failed remoting call, is shown only
                // as its message.
                MessageBox.Show(e.Message);
            }
            finally
            {
                mutex.Close();
            }
        }
   
   
    }
}
