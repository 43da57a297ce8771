using System;

namespace ObroNix
{
    /// <summary>
    /// Remote object of the browser (served on BrowserRemotingPort as "popUp" and "inquiry"): each
    /// call raises the matching static event, which the browser window handles.
    /// </summary>
    public class BrowserRemotable : MarshalByRefObject, RalvavanRemoteInterface.ObroNixInterface
    {
        public delegate void PopUpDelegate(bool flag);
        public delegate void InquiryDelegate(string item);

        public static event PopUpDelegate popUpEvent;
        public static event InquiryDelegate inquiryEvent;

        public void popUp(bool flag)
        {
            if (popUpEvent != null)
                popUpEvent(flag);
        }

        public void inquiry(string item)
        {
            if (inquiryEvent != null)
                inquiryEvent(item);
        }
    }
}
