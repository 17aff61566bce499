/*
 * Exposes the My.Computer, My.User, My.Request, My.Response and My.Application.Log entry points
 * for a web project. Computer, User and Log each read through a static ThreadSafeObjectProvider,
 * which builds its object on the first read and keeps it in a ContextValue, so later reads in the
 * same context get that same instance. Request and Response do not cache anything; they look up
 * HttpContext.Current on every call and return its request or response, or null when there is no
 * current request.
 */
namespace My {
    
    
    /// <summary>
    /// Provides access to the Class Library's functionality from an ASP.NET application.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class MyComputer : global::Microsoft.VisualBasic.Devices.ServerComputer {
        
        /// <summary>
        /// Does nothing beyond the ServerComputer base construction; this public parameterless
        /// constructor is what meets the new() constraint when the provider builds a MyComputer.
        /// </summary>
        [global::System.Diagnostics.DebuggerHiddenAttribute()]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        public MyComputer() {
            return;
        }
    }
    
    /// <summary>
    /// Provides strongly-typed access to the functionality of a Web site.
    /// </summary>
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    internal sealed class MyProject {
        
        /// <summary>
        /// Creates a T on first use and returns the stored one afterwards; the new() constraint is
        /// what lets GetInstance build T with no arguments.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        [global::System.Runtime.InteropServices.ComVisibleAttribute(false)]
        internal sealed class ThreadSafeObjectProvider<T> where T : new() {
            
            /// <summary>
            /// Holds the cached instance; the field is readonly, so the ContextValue holder is
            /// fixed at construction and only its Value changes.
            /// </summary>
            private readonly Microsoft.VisualBasic.MyServices.Internal.ContextValue<T> m_Context;
            
            internal T GetInstance {
                [global::System.Diagnostics.DebuggerHiddenAttribute()]
                get {
                    T TInstance = default(T);
                    TInstance = this.m_Context.Value;
                    // A null Value means nothing has been stored yet in this context, so a new T
                    // is built and written back; the next read in the same context finds it and
                    // skips construction.
                    if ((TInstance == null)) {
                        TInstance = new T();
                        this.m_Context.Value = TInstance;
                    }
                    return TInstance;
                }
            }
            
            [global::System.Diagnostics.DebuggerHiddenAttribute()]
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
            public ThreadSafeObjectProvider() {
                // Each provider gets its own ContextValue, so the Computer, User and Log instances
                // are stored separately.
                this.m_Context = new Microsoft.VisualBasic.MyServices.Internal.ContextValue<T>();
            }
        }
        
        /// <summary>
        /// Static, so one provider per type lives for the whole application while the objects it
        /// hands out are kept per context.
        /// </summary>
        private static readonly MyProject.ThreadSafeObjectProvider<MyComputer> m_ComputerObjectProvider = new MyProject.ThreadSafeObjectProvider<MyComputer>();
        
        private static readonly MyProject.ThreadSafeObjectProvider<Microsoft.VisualBasic.ApplicationServices.WebUser> m_UserObjectProvider = new MyProject.ThreadSafeObjectProvider<Microsoft.VisualBasic.ApplicationServices.WebUser>();
        
        private static readonly MyProject.ThreadSafeObjectProvider<Microsoft.VisualBasic.Logging.AspLog> m_LogObjectProvider = new MyProject.ThreadSafeObjectProvider<Microsoft.VisualBasic.Logging.AspLog>();
        
        /// <summary>
        /// Returns information about the host computer.
        /// </summary>
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Computer")]
        internal static MyComputer Computer {
            [global::System.Diagnostics.DebuggerHiddenAttribute()]
            get {
                return MyProject.m_ComputerObjectProvider.GetInstance;
            }
        }
        
        /// <summary>
        /// Returns information about the current web user.
        /// </summary>
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.User")]
        internal static Microsoft.VisualBasic.ApplicationServices.WebUser User {
            [global::System.Diagnostics.DebuggerHiddenAttribute()]
            get {
                return MyProject.m_UserObjectProvider.GetInstance;
            }
        }
        
        /// <summary>
        /// Returns information about the HTTP request for the current web request.
        /// </summary>
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Request")]
        internal static global::System.Web.HttpRequest Request {
            [global::System.Diagnostics.DebuggerHiddenAttribute()]
            get {
                global::System.Web.HttpContext HttpContext = default(global::System.Web.HttpContext);
                // Current is null when code runs outside an ASP.NET request, for example on a
                // background thread, so callers must handle a null result.
                HttpContext = global::System.Web.HttpContext.Current;
                if ((HttpContext == null)) {
                    return null;
                }
                return HttpContext.Request;
            }
        }
        
        /// <summary>
        /// Returns information about the HTTP response.
        /// </summary>
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Response")]
        internal static global::System.Web.HttpResponse Response {
            [global::System.Diagnostics.DebuggerHiddenAttribute()]
            get {
                global::System.Web.HttpContext HttpContext = default(global::System.Web.HttpContext);
                // Same rule as Request: with no current context the getter returns null rather
                // than throwing.
                HttpContext = global::System.Web.HttpContext.Current;
                if ((HttpContext == null)) {
                    return null;
                }
                return HttpContext.Response;
            }
        }
        
        /// <summary>
        /// Returns the ASP.NET application file logger.
        /// </summary>
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Application.Log")]
        internal static Microsoft.VisualBasic.Logging.AspLog Log {
            [global::System.Diagnostics.DebuggerHiddenAttribute()]
            get {
                return MyProject.m_LogObjectProvider.GetInstance;
            }
        }
    }
}
