/*
 * Reads the install paths, log folder, startup script path and log level from the app settings
 * when the application starts. It exports them to the process environment, with the tool folders
 * put in front of PATH, and then creates the shared Tcl interpreter. Tcl_Interpreter and Logger
 * read these static fields later, and the interpreter constructor is the first code to log, so
 * GetInterpreter has to stay the last step of Application_Start. The application-end and session
 * events each call one restricted Tcl procedure, picked from mRestrictedAPIArray by a
 * RestrictedAPIType value, and ignore its result.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.SessionState;
using orAspWebRoot.Tcl;
// Global code for or Asp Web Root.

namespace orAspWebRoot
{
    public class Global : System.Web.HttpApplication
    {
        /// <summary>
        /// Filled once in Application_Start; Tcl_Interpreter copies these into the Tcl env array,
        /// and Logger reads the log folder and level from here on its first call.
        /// </summary>
        public static string mFenvavelLicFile = "";
        public static string mFenvavelRoot = "";
        public static string mFenvavelPath = "";
        public static string mPath = "";
        public static string mLogDir = "";
        public static string mStartupScript = "";
        public static string mConfiguredLogLevel = "0";

        /// <summary>
        /// Set to 1 only by Tcl_ValidateStartUpScript, when the server-init procedure returns the
        /// expected code.
        /// </summary>
        public static int mIsStartupScriptInitCorrect = 0;

		public enum RestrictedAPIType
		{
			ServerInit = 0,
			ServerEnd = 1,
			SessionInit = 2,
			SessionEnd = 3,
			VirtualDirSet = 4
		};

		/// <summary>
		/// The order must match RestrictedAPIType because the enum value is the index, so
		/// SessionEnd (3) selects the fourth name. Tcl_EvalPermitted refuses any command whose
		/// first word equals one of these names, ignoring case, so they can only be run through
		/// Tcl_EvalRestricted.
		/// </summary>
		public static string[] mRestrictedAPIArray = { "_calrebexOrServerInit", "_calrebexOrServerEnd", "_calrebexOrSessionInit", "_calrebexOrSessionEnd", "_calrebexOrVirtualDirSet" };

        // Event for the first time client comes in. 
        protected void Application_Start(object sender, EventArgs e)
        {
            mFenvavelLicFile = ConfigurationManager.AppSettings["FENVAVEL_LIC_FILE"];
            mFenvavelRoot = ConfigurationManager.AppSettings["CDSROOT"];
            mLogDir = ConfigurationManager.AppSettings["ORWEB_LOGDIR"];
            mStartupScript = ConfigurationManager.AppSettings["ORWEB_STARTUP_SERVERTCL"];
            mConfiguredLogLevel = ConfigurationManager.AppSettings["ORWEB_LOGLEVEL"];
            // An empty setting becomes "0", which Logger converts to LogSeverity.Critical, so only
            // Critical messages get written.
            if (mConfiguredLogLevel == "") mConfiguredLogLevel = "0";

            string path = "";
            // Each entry ends with ';' so the existing PATH can be appended as it is; the tool
            // folders come first and are searched before anything already on PATH.
            path += mFenvavelRoot + "/tools/Qt/32bit/bin;";
            path += mFenvavelRoot + "/tools/tcltk/8.4/bin;";
            path += mFenvavelRoot + "/tools/bin;";
            path += mFenvavelRoot + "/tools/fet/bin;";
            path += mFenvavelRoot + "/tools/fet/pvt/bin;";
            path += mFenvavelRoot + "/tools/pcb/bin;";
            path += mFenvavelRoot + "/tools/capture;";
            path += mFenvavelRoot + "/tools/jre/bin/client;";
            path += mFenvavelRoot + "/OpenAccess/bin/win32/opt;";
            path += mFenvavelRoot + "/tools/pspice;";
            path += mFenvavelRoot + "/tools/QT/bin;";
            string lPath = System.Environment.GetEnvironmentVariable("PATH");
            mPath = path + lPath;

            // Set the environment variables (Qt dlls and libs need them to run)
            System.Environment.SetEnvironmentVariable("CDSROOT", mFenvavelRoot);
            System.Environment.SetEnvironmentVariable("FENVAVEL_INST_DIR", mFenvavelRoot);
            System.Environment.SetEnvironmentVariable("FENVAVEL_LIC_FILE", mFenvavelLicFile);
            // These change this process's environment: Tcl_SetAutoPath later reads CDSROOT back
            // from it, and Tcl_SetEnvVar copies the same values into the Tcl env array.
            System.Environment.SetEnvironmentVariable("PATH", mPath);

            // Start global tcl interpreter
            Tcl_Interpreter.GetInterpreter();
        }

        // Event when the last client goes away.
        protected void Application_End(object sender, EventArgs e)
        {
            Logger.Log(Logger.LogSeverity.Important, "Server terminating");

            string result = "";
            // Goes through Tcl_EvalRestricted because Tcl_EvalPermitted would refuse this name;
            // the result is not used.
            Tcl_Interpreter.GetInterpreter().Tcl_EvalRestricted(mRestrictedAPIArray[(int)RestrictedAPIType.ServerEnd], ref result);            
        }

        // Event when client starts.
        protected void Session_Start(object sender, EventArgs e)
        {
            Session["sid"] = Session.SessionID;
            Session["sid"] = "Dummy"; 

            Logger.Log(Logger.LogSeverity.Important, "Session starting for client with session id: "
            + Session.SessionID);
			
            string result = "";
            // The session ID becomes the procedure's single argument: the command is the
            // SessionInit name, a space, then the ID.
            Tcl_Interpreter.GetInterpreter().Tcl_EvalRestricted(mRestrictedAPIArray[(int)RestrictedAPIType.SessionInit] + " " + Session.SessionID, ref result);
        }

        // Event when client goes away.
        protected void Session_End(object sender, EventArgs e)
        {
            Logger.Log(Logger.LogSeverity.Important, "Session ending for client with session id: "
            + Session.SessionID);

            string result = "";
            Tcl_Interpreter.GetInterpreter().Tcl_EvalRestricted(mRestrictedAPIArray[(int)RestrictedAPIType.SessionEnd] + " " + Session.SessionID, ref result);
        }
    }
}
