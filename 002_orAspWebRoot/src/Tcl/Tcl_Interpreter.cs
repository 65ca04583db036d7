/*
 * Wraps one process-wide Tcl interpreter that is built on the first GetInterpreter call and then
 * shared by every request thread. Construction runs a fixed sequence: load Tcl, send stdout and
 * stderr to log files, wrap puts and flush, copy the environment, extend auto_path, define a
 * detection procedure, source the configured startup script, and finally check that the script's
 * server-init procedure returns the expected code. All evaluation goes through Tcl_Eval under the
 * static mLockEval. Client commands enter through Tcl_EvalPermitted or Tcl_EvalListPermitted,
 * which refuse the restricted procedure names; server code uses Tcl_EvalRestricted.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using orAspWebRoot.Tcl;

// Tcl_Interface code for orAspWebRoot.
namespace orAspWebRoot.Tcl
{
    // We will use Tcl_Interpreter as a singleton class.
    // The class will use lazy instantialization (start the instance of the 
    // interpretter when it is first called) to optimize global initialization.
    // therefore, in order to ensure thread-safety, we will be using locking 
    // in the creation of the interpreter.

    /// <summary>
    /// Concrete class for creation of a tcl interpreter.
    /// </summary>
    public class Tcl_Interpreter
    {



        /// <summary>
        /// Handle from Tcl_CreateInterp; every constructed instance has a nonzero one, since the
        /// constructor throws otherwise.
        /// </summary>
        private IntPtr mTclInterp = IntPtr.Zero;
        // The log channels that Tcl_InitChannels opened for stdout and stderr.
        private IntPtr mChannelOut = IntPtr.Zero;
        private IntPtr mChannelErr = IntPtr.Zero;
        // Added to verify that the correct startup file is being sourced.
        private string mStartUpScriptReturnCode = "8157";

        /// <summary>
        /// Runs inside GetInterpreter's lock on mLockEval; the Tcl_Eval calls below take the same
        /// lock again, which C# allows on the thread that already owns it.
        /// </summary>
        private Tcl_Interpreter()
        {
            if (mTclInterp == IntPtr.Zero)
            {
                Logger.Log(Logger.LogSeverity.Important, "Creating Tcl_Interpreter");
                mTclInterp = Tcl_Interface.Tcl_CreateInterp();
                if (mTclInterp != IntPtr.Zero)
                {
                    // Tcl_FindExecutable runs before Tcl_Init so Tcl can set up its library
                    // lookup. Channels are opened before puts and flush are wrapped, and env and
                    // auto_path are set before the startup script is sourced so the script can
                    // rely on them. Validation comes last because it calls a procedure the script
                    // defines. Results of these steps are not checked; only a zero interpreter
                    // handle stops construction.
                    Tcl_FindExecutable("tclsh.exe");
                    Tcl_Init();
                    string lResult = "";
                    Tcl_EvalPermitted("global env", ref lResult);
                    Tcl_InitChannels();
                    Tcl_RedefineChannelCommands();
                    Tcl_SetEnvVar();
                    Tcl_SetAutoPath();
                    Tcl_AddServerDetectionCommand();
                    Tcl_LoadStartupScript();
                    Tcl_ValidateStartUpScript();
                }
            }

            if (mTclInterp == IntPtr.Zero)
            {
                Logger.Log(Logger.LogSeverity.Critical, "Error in creating Tcl_Interpreter");
                throw new SystemException("can not initialize Tcl interpreter");
            }
        }

        private void Tcl_FindExecutable(string name)
        {
            Logger.Log(Logger.LogSeverity.Important, "Finding executable: "
                + name);
            Tcl_Interface.Tcl_FindExecutable(name);
        }

        private int Tcl_Init()
        {
            int output = 0;
            // Tcl's code comes back unchanged: 0 (TCL_OK) is logged as Important and anything else
            // as Critical, but the constructor carries on either way.
            output = Tcl_Interface.Tcl_Init(mTclInterp);
            if (output == 0)
            {
                Logger.Log(Logger.LogSeverity.Important, "Initializing Tcl: "
                  + "Return Code: " + output);
            }
            else
            {
                Logger.Log(Logger.LogSeverity.Critical, "Initializing Tcl: "
                  + "Error Return Code: " + output);
            }
            return output;
        }

        private void Tcl_SetEnvVar()
        {
            Logger.Log(Logger.LogSeverity.Important, "Setting Tcl Environment");
            string lCommand = ""; string lResult = "";
            // Each value is wrapped in braces so spaces, backslashes, '$' and '[' in a path are
            // taken literally; a root of C:\Program Files\x stays one word.
            lCommand = "set env(CDSROOT) {" + Global.mFenvavelRoot + "}";
            lResult = "";
            Tcl_EvalPermitted(lCommand, ref lResult);

            lCommand = "set env(FENVAVEL_INST_DIR) {" + Global.mFenvavelRoot + "}";
            lResult = "";
            Tcl_EvalPermitted(lCommand, ref lResult);

            lCommand = "set env(FENVAVEL_LIC_FILE) {" + Global.mFenvavelLicFile + "}";
            lResult = "";
            Tcl_EvalPermitted(lCommand, ref lResult);

            lCommand = "set env(PATH) {" + Global.mPath + "}";
            lResult = "";
            Tcl_EvalPermitted(lCommand, ref lResult);

        }

        private void Tcl_SetAutoPath()
        {
            Logger.Log(Logger.LogSeverity.Important, "Setting Tcl AutoPath");

            // CDSROOT is read from the process environment that Application_Start set, not from
            // the Tcl env array.
            string tclCodeDir = Environment.GetEnvironmentVariable("CDSROOT")
                           + "/tools/capture/tclscripts";

            // OR15197303, we used to manually add the tool directory to the root here,
            // however we will allow that functionality to be setup by the startup.tcl
            // file. That way users will have complete control over which tool directories
            // are able to load.

            string strCommand = "lappend ::auto_path ";
            strCommand += "[ file normalize {";
            strCommand += tclCodeDir;
            strCommand += "}]\n";


            // The script first adds the tclscripts folder itself, then each immediate subfolder in
            // sorted order; with subfolders b and a, auto_path gains .../tclscripts, .../a, .../b.
            // If glob finds no subfolder it raises an error and the rest of the script stops, but
            // the first lappend has already run.
            string strCommand1 = "set lDirs [glob -type d [file normalize {";
            strCommand1 += tclCodeDir;
            strCommand1 += "/*}] ]\n";
            strCommand1 += "set lDirs [lsort $lDirs]\n";
            strCommand1 += "foreach lDir $lDirs {\n";
            strCommand1 += "lappend ::auto_path ";
            strCommand1 += "[file normalize $lDir ] \n}";
            strCommand += strCommand1;

            string lResult = "";
            Tcl_EvalPermitted(strCommand, ref lResult);
        }

        private string Tcl_LoadStartupScript()
        {
            Logger.Log(Logger.LogSeverity.Important, "Setting Tcl Load Startup Script");
            string lFile = Global.mStartupScript;
            // With no configured script nothing is sourced; the constructor ignores the returned
            // result, and success is judged only by Tcl_ValidateStartUpScript.
            if (lFile == "")
                return "";
            string strCommand = "source {";
            strCommand += lFile + "}";

            string strResult = "";
            Tcl_EvalPermitted(strCommand, ref strResult);

            return strResult;
        }

        private unsafe int Tcl_Eval(string command, ref string result)
        {
            // Returns 1, the same code as TCL_ERROR, so callers handle a missing interpreter like
            // a failed command.
            if (mTclInterp == IntPtr.Zero)
            {
                result = "Tcl Interpreter has not been properly initialized";
                Logger.Log(Logger.LogSeverity.Critical, result);
                return 1;
            }

            // The lock covers both the eval and the copy of the result, since an eval on another
            // thread would overwrite the interpreter's single result.
            lock (mLockEval)
            {
                // Tcl keeps its standard channels per thread, and requests come on any thread:
                // point this thread's stdout and stderr at the log channels too.
                if (mChannelOut != IntPtr.Zero) Tcl_Interface.Tcl_SetStdChannel(mChannelOut, 4);
                if (mChannelErr != IntPtr.Zero) Tcl_Interface.Tcl_SetStdChannel(mChannelErr, 8);
                // Returns Tcl's completion code as it is: 0 for TCL_OK, 1 for TCL_ERROR, and any
                // other code passed through unchanged.
                int returnVal = Tcl_Interface.Tcl_Eval(mTclInterp, command);
                // Tcl's strings are UTF-8.
                sbyte* lResult = (sbyte*)Tcl_Interface.Tcl_GetStringResult(mTclInterp);
                // Counts bytes up to the terminating zero, then decodes them; the bytes C3 A9 give
                // length 2 and decode to the single character é.
                int lLength = 0;
                while (lResult[lLength] != 0) lLength++;
                result = new string(lResult, 0, lLength, System.Text.Encoding.UTF8);
                return returnVal;
            }
        }


        // For evaluating all defined commands permitted from the client.
        public int Tcl_EvalPermitted(string command, ref string result)
        {


            // verify it is not a forbidden command
            foreach (string restrictedAPI in Global.mRestrictedAPIArray)
            {
                // The first word is found by trimming leading whitespace and splitting once on
                // whitespace, then compared ignoring case. For "  _calrebexOrServerEnd x" it is
                // "_calrebexOrServerEnd", so the call is refused with 1. An empty command yields
                // an empty first word and is passed on.
                if (string.Compare(restrictedAPI, command.TrimStart().Split((char[])null, 2)[0], true) == 0)
                {
                    result = "Attempting to call restricted command: "
                     + command + " : Permission denied";
                    Logger.Log(Logger.LogSeverity.Critical, result);
                    return 1;
                }
            }

            int lReturnVal = Tcl_Eval(command, ref result);

            // Successful commands log at Trivial, so they only appear when the configured level is
            // 3.
            if (lReturnVal == 0)
            {
                Logger.Log(Logger.LogSeverity.Trivial, "Running command: "
                 + command + " Result: " + result);
            }
            else
            {
                Logger.Log(Logger.LogSeverity.Critical, "Running command: "
                 + command + " Error Result: " + result);
            }
            return lReturnVal;
        }

        // For evaluating a client's command as one command whose words are taken as they are:
        // the command is read as a Tcl list, and lastWord is appended to it as a word of its own.
        public int Tcl_EvalListPermitted(string command, string lastWord, ref string result)
        {
            string lCommand = "";
            lock (mLockEval)
            {
                // The client text goes into a Tcl variable rather than into the script, so it is
                // not substituted at this step; null becomes an empty list. Holding the lock keeps
                // another thread from replacing the variable before linsert reads it.
                Tcl_Interface.Tcl_SetVar(mTclInterp, "::orClientCommand", command ?? "", 0);
                // linsert parses the text as a list and returns it in canonical form with lastWord
                // added, so "foo a b" with "s1" gives "foo a b s1". Text that is not a valid list,
                // such as "foo {a", makes linsert fail, and its error message is returned with 1.
                if (Tcl_Eval("linsert $::orClientCommand end {" + lastWord + "}", ref lCommand) != 0)
                {
                    result = lCommand;
                    return 1;
                }
            }
            // The rebuilt command then goes through the restricted-name check and is evaluated as
            // one command.
            return Tcl_EvalPermitted(lCommand, ref result);
        }

        // For evaluating only restricted commands on the server by the server.
        public int Tcl_EvalRestricted(string command, ref string result)
        {
            // Skips the restricted-name check and the result logging that Tcl_EvalPermitted does.
            int lReturnVal = Tcl_Eval(command, ref result);
            return lReturnVal;
        }

        private void Tcl_AddServerDetectionCommand()
        {
            Logger.Log(Logger.LogSeverity.Important, "Adding Server Detection Method: "
                        + "_calrebexOrIsTclRunningInsideAspServer");

            // The procedure takes no arguments and returns 1; it is defined before the startup
            // script is sourced, so the script can call it.
            string strCommand = "proc _calrebexOrIsTclRunningInsideAspServer {} {\n";
            strCommand += "return 1\n";
            strCommand += "}\n";

            string lResult = "";
            Tcl_EvalPermitted(strCommand, ref lResult);
        }

        private unsafe int Tcl_InitChannels()
        {
            Logger.Log(Logger.LogSeverity.Important, "Initializing Channels");
            string strResult = "";
            // Mode w+ truncates both files on every start, and "644" is parsed as octal for the
            // permissions argument.
            string strChannelOut = Global.mLogDir + "/orwebstdout.txt";
            string strChannelErr = Global.mLogDir + "/orwebstderr.txt";
            IntPtr channelOut = Tcl_Interface.Tcl_OpenFileChannel(mTclInterp,
            strChannelOut, "w+", Convert.ToInt32("644", 8));
            if (channelOut != IntPtr.Zero)
            {
                // Options are set with a null interpreter, so a failing option leaves no error
                // result. The stored handle lets Tcl_Eval make this channel stdout on whichever
                // thread runs a command.
                Tcl_Interface.Tcl_SetChannelOption(IntPtr.Zero, channelOut, "-blocking", "off");
                Tcl_Interface.Tcl_SetChannelOption(IntPtr.Zero, channelOut, "-translation", "lf");
                Tcl_Interface.Tcl_SetChannelOption(IntPtr.Zero, channelOut, "-buffering", "none");
                Tcl_Interface.Tcl_SetChannelOption(IntPtr.Zero, channelOut, "-encoding", "identity");
                Tcl_Interface.Tcl_RegisterChannel(mTclInterp, channelOut);
                Tcl_Interface.Tcl_SetStdChannel(channelOut, 4); // 4: TCL_STDOUT
                mChannelOut = channelOut;
            }
            else
            {
                // On failure the field stays zero and Tcl_Eval skips that channel; the errno text
                // is only logged.
                int errorCode = Tcl_Interface.Tcl_GetErrno();
                strResult = Marshal.PtrToStringAnsi((IntPtr)Tcl_Interface.Tcl_ErrnoMsg(errorCode));
                Logger.Log(Logger.LogSeverity.Critical, "Initialization of stdout channel failed, "
                + "Reason: " + strResult);
            }

            IntPtr channelErr = Tcl_Interface.Tcl_OpenFileChannel(mTclInterp,
            strChannelErr, "w+", Convert.ToInt32("644", 8));
            if (channelErr != IntPtr.Zero)
            {
                Tcl_Interface.Tcl_SetChannelOption(IntPtr.Zero, channelErr, "-blocking", "off");
                Tcl_Interface.Tcl_SetChannelOption(IntPtr.Zero, channelErr, "-translation", "lf");
                Tcl_Interface.Tcl_SetChannelOption(IntPtr.Zero, channelErr, "-buffering", "none");
                Tcl_Interface.Tcl_SetChannelOption(IntPtr.Zero, channelErr, "-encoding", "identity");
                Tcl_Interface.Tcl_RegisterChannel(mTclInterp, channelErr);
                Tcl_Interface.Tcl_SetStdChannel(channelErr, 8); // 8: TCL_STDERR
                mChannelErr = channelErr;
            }
            else
            {
                int errorCode = Tcl_Interface.Tcl_GetErrno();
                strResult = Marshal.PtrToStringAnsi((IntPtr)Tcl_Interface.Tcl_ErrnoMsg(errorCode));
                Logger.Log(Logger.LogSeverity.Critical, "Initialization of stderr channel failed, "
                + "Reason: " + strResult);
            }
            // Always returns 1, and the constructor ignores the value.
            return 1;
        }

        private void Tcl_RedefineChannelCommands()
        {
            Logger.Log(Logger.LogSeverity.Important, "Redfining Channels");
            // Redefine puts and flush
            string strCommand = "proc redef_puts {} {\n";
            // The check for ::tcl::puts makes a second run do nothing instead of renaming the
            // wrapper over the saved original. The wrapper passes its arguments to the real
            // command inside catch, so a failed write raises no error in the calling script. Its
            // result is catch's code rather than the command's.
            strCommand += "if ![llength [info command ::tcl::puts]] {\n";
            strCommand += "rename puts ::tcl::puts\n";
            strCommand += "proc puts args {\n";
            strCommand += "catch {eval ::tcl::puts $args}\n";
            strCommand += "}\n";
            strCommand += "}\n";
            strCommand += "}\n";
            strCommand += "proc redef_flush {} {\n";
            strCommand += "if ![llength [info command ::tcl::flush]] {\n";
            strCommand += "rename flush ::tcl::flush\n";
            strCommand += "proc flush args {\n";
            strCommand += "catch {eval ::tcl::flush $args}\n";
            strCommand += "}\n";
            strCommand += "}\n";
            strCommand += "}\n";
            strCommand += "redef_puts\n";
            strCommand += "redef_flush\n";

            string lResult = "";
            Tcl_EvalPermitted(strCommand, ref lResult);
        }

        // Added this method to check if a startup file that could not be sourced
        private int Tcl_ValidateStartUpScript()
        {
            Logger.Log(Logger.LogSeverity.Important, "Validating server startup script");
            string lResult = "";
            // Calls the server-init procedure through the restricted path, because
            // Tcl_EvalPermitted would refuse its name. If the startup script did not define it,
            // Tcl returns an error message that never matches, so the flag stays 0 and page
            // requests are turned away.
            Tcl_EvalRestricted(Global.mRestrictedAPIArray[(int)Global.RestrictedAPIType.ServerInit], ref lResult);

            if (lResult == mStartUpScriptReturnCode)
            {
                Global.mIsStartupScriptInitCorrect = 1;
                Logger.Log(Logger.LogSeverity.Important, "The server startup script is correct");
                return 1;
            }
            Logger.Log(Logger.LogSeverity.Critical, "The server is missing the required initialization files and procedures");
            return 0;

        }

        public void Tcl_SetVirtualDirPaths(Dictionary<string, string> pDirs)
        {
            Logger.Log(Logger.LogSeverity.Important, "Setting Virtual Directory Paths");

            foreach (KeyValuePair<string, string> lPair in pDirs)
            {
                string output = "";

                Logger.Log(Logger.LogSeverity.Important, "SetVirtualDirPath: VirtualDir = " + lPair.Key + " PhysicalPath = " + lPair.Value);
				// Key and value are braced as two separate words, as in {/docs} {C:/site/docs},
				// and each call's result is ignored; an empty dictionary produces only the log
				// line.
				Tcl_EvalRestricted(Global.mRestrictedAPIArray[(int)Global.RestrictedAPIType.VirtualDirSet] + " {" + lPair.Key + "} {" + lPair.Value + "}", ref output);
            }
        }
        
		/// <summary>
		/// Static lock shared by GetInterpreter, Tcl_Eval and Tcl_EvalListPermitted, so only one
		/// thread uses the interpreter at a time.
		/// </summary>
		private static object mLockEval = new object();
        private static Tcl_Interpreter mInterperter = null;


        // Locked so that parallel threads do not race to create the interpreter.
        public static Tcl_Interpreter GetInterpreter()
        {
            // If the constructor throws, the field stays null and the next call tries to build the
            // interpreter again.
            lock (mLockEval)
            {
                if (mInterperter == null)
                {
                    mInterperter = new Tcl_Interpreter();
                }
                return (mInterperter);
            }
        }





    }
}
