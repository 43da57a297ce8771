/*
 * Shows a small always-on-top notice window for a set time, then ends the program. Main shows the
 * FlashMessage before the message loop starts. It then takes a named mutex and runs the loop only
 * if it gets the mutex within one second. FlashMessage.Show starts a timer whose single tick
 * clears and hides the window, and a plain user close is turned into a hide. Main ends the loop
 * when it sees the window hidden.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace RALVAVAN.Message
{
    static class Program
    {
        /// <summary>
        /// アプリケーションのメイン エントリ ポイントです。
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            FlashMessage m = new FlashMessage();
            // The window is painted here, before Application.Run; with 3000 ms the timer hides it
            // about three seconds after the loop starts handling ticks.
            m.Show("Hello,\nWelcome to RALVAVAN.", 3000, 0.8);

            string MutexName = "ed24df95-f467-4eb7-8678-8b00056916f8";
            bool createNew;
            // The calling thread owns the mutex at once only if it was newly created; otherwise
            // WaitOne below waits up to one second for another holder.
            System.Threading.Mutex mutex = new System.Threading.Mutex(true, MutexName, out createNew);

            // The notice only hides itself (after its time, or when the user closes it): then the
            // message loop and the program end.
            m.VisibleChanged += delegate { if (!m.Visible) Application.ExitThread(); };
            try {
                // If the wait times out, Application.Run is never called and Main returns.
                if (mutex.WaitOne(1000, false))
                {
                    Application.Run(m);
                    // Keeps the mutex reachable until the loop ends, so the collector cannot
                    // finalize it while the window is up.
                    GC.KeepAlive(mutex);
                }
            }
            catch (System.Threading.AbandonedMutexException)
            {
                // The instance that held the mutex ended without releasing it; this one owns it now.
                Application.Run(m);
            }
            catch { }
        }
    }

    public class FlashMessage : System.Windows.Forms.Form
    {
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private IContainer components;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.richTextBox1 = new RichTextBox();
            this.SuspendLayout();
            // 
            // richTextBox1
            // 
            this.richTextBox1.BackColor = Color.Lavender;
            this.richTextBox1.BorderStyle = BorderStyle.None;
            this.richTextBox1.Location = new Point(7, 9);
            this.richTextBox1.Name = "richTextBox1";
            this.richTextBox1.ReadOnly = true;
            this.richTextBox1.Size = new Size(394, 125);
            this.richTextBox1.TabIndex = 0;
            this.richTextBox1.Text = "";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new SizeF(7F, 15F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.Lavender;
            this.ClientSize = new Size(409, 141);
            this.Controls.Add(this.richTextBox1);
            this.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.Name = "FlashMessage";
            this.Opacity = 0.85D;
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "RALVAVAN  Message";
            this.TopMost = true;
            this.ResumeLayout(false);

        }

        #endregion

        /// <summary>
        /// タイマー
        /// </summary>
        private Timer timer=new Timer();
    
        /// <summary>
        /// このアプリケーション
        /// </summary>
        public FlashMessage()
        {
            this.InitializeComponent();

            this.richTextBox1.Text = "";
            TopMost = true;

            this.timer.Tick += new EventHandler(this.timer_Tick);
            // The timer stays idle until Show starts it.
            this.timer.Stop();
            this.FormClosing += new FormClosingEventHandler(this.FlashMessage_FormClosing);
        }

        /// <summary>
        /// フォーム閉じるときに実行される
        /// </summary>
        private void FlashMessage_FormClosing(object sender, FormClosingEventArgs e) {
            //Ctrlキーが押されている時は終了する
            if (ModifierKeys == Keys.Control)
            {
                // With Ctrl held the close is not cancelled, so the form really closes and
                // Application.Run returns.
                return;
            }

            //ユーザーの操作による時はキャンセルする
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                // Hiding keeps the form reusable for another Show; here Main's VisibleChanged
                // handler then ends the loop.
                this.Visible = false;
            }
        }

        /// <summary>
        /// Clears and hides the message when the display time has elapsed.
        /// </summary>
        private void timer_Tick(object sender, EventArgs e) {
            if (this.InvokeRequired) // true if called from a thread other than the main thread
            {
                UISafeCallback d = new UISafeCallback(timer_Tick);
                // Invoke blocks until the UI thread has run this handler with the same arguments.
                this.Invoke(d, new object[] { sender, e });
                return;
            }

            try
            {
                this.richTextBox1.Text = "";
                this.Visible = false;
            }
            catch
            {
                // Even if clearing the text throws, the window still hides.
                this.Visible = false;
            }
            finally
            {
                // Stopping here gives one tick per Show; Show restarts the timer.
                this.timer.Stop();
            }
        }

        private System.Windows.Forms.RichTextBox richTextBox1;
        private System.Threading.Thread m_WorkerThread;

        /// <summary>
        /// 表示する文字列
        /// </summary>
        public void Show(string str, int msec, double opacity) {
            richTextBox1.Text = str;
            this.Opacity = opacity;
            base.Show();
            this.Activate();
            // Refresh paints immediately, since no message loop may be running yet.
            this.Refresh();
            // Interval is set before Start so this call's duration applies; a Forms timer rejects
            // zero or negative intervals.
            this.timer.Interval = msec;
            this.timer.Start();
        }

        /// <summary>
        /// delegate.
        /// </summary>
        delegate void UISafeCallback(object sender, EventArgs e);
    }
}
