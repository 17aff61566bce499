/*
 * Defines the web application class. Its Profile property casts the current context's profile to
 * DefaultProfile. When an "AppUrl" entry exists in application state at shutdown, the End handler
 * waits one second, requests that URL once and closes the response without reading its body. The
 * other lifecycle handlers are empty.
 */
namespace ASP
{
using System;
    using System.IO;
    using System.Net;
    using System.Web;
    using System.Web.SessionState;
    using System.Web.Security;
    using System.Web.Profile;

    public class global_asax : System.Web.HttpApplication {
        [System.Diagnostics.DebuggerNonUserCode()]
        public global_asax() {
            if ((global_asax.__initialized == false)) {
                global_asax.__initialized = true;
            }
        }
        
        protected System.Web.Profile.DefaultProfile Profile {
            get {
                return ((System.Web.Profile.DefaultProfile)(this.Context.Profile));
            }
        }
        
        private static bool __initialized;
        
        private void Application_Start(object sender, System.EventArgs e) {
        }
        
        private void Application_End(object sender, System.EventArgs e) {
            if (this.Application["AppUrl"] != null) {
                System.Threading.Thread.Sleep(1000);
                // The cast assumes the stored value is a string; any other type throws
                // InvalidCastException.
                string verifUrl = (string)this.Application["AppUrl"];
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(verifUrl);
                // GetResponse blocks until the server answers and throws a WebException on network
                // failure or an error status.
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                response.Close();
            }
        }
        
        private void Application_Error(object sender, System.EventArgs e) {
        }
        
        private void Session_Start(object sender, System.EventArgs e) {
        }
        
        private void Session_End(object sender, System.EventArgs e) {
        }
    }
}
