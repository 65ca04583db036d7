/*
 * Declares the Tcl 8.4 C library entry points that Tcl_Interpreter calls, all with the cdecl
 * convention. String arguments use the DllImport default marshaling, as ANSI byte strings.
 * Interpreter, channel and object handles stay opaque IntPtr values. Functions returning char*
 * hand back memory owned by Tcl, which callers read as bytes through sbyte* or IntPtr and copy
 * into .NET strings.
 */
using System;
using System.Runtime.InteropServices;

namespace orAspWebRoot.Tcl
{
    public class Tcl_Interface
    {
        /// <summary>
        /// Returns the new interpreter handle, or IntPtr.Zero on failure, which the Tcl_Interpreter
        /// constructor treats as fatal.
        /// </summary>
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr Tcl_CreateInterp();
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern void Tcl_FindExecutable(string name);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int Tcl_Init(IntPtr interp);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int Tcl_Eval(IntPtr interp, string command);
        /// <summary>
        /// The pointer stays owned by the interpreter and can change on the next evaluation, so
        /// Tcl_Eval copies it while it still holds its lock.
        /// </summary>
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern unsafe char* Tcl_GetStringResult(IntPtr interp);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr Tcl_GetObjResult(IntPtr interp);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern unsafe char* Tcl_GetStringFromObj(IntPtr tclObj, IntPtr length);
        /// <summary>
        /// Returns IntPtr.Zero when the file can't be opened; the reason is then read with
        /// Tcl_GetErrno and Tcl_ErrnoMsg.
        /// </summary>
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr Tcl_OpenFileChannel(IntPtr interp, string filename,
            string mode, int permissions);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int Tcl_SetChannelOption(IntPtr interp, IntPtr channel,
            string option, string value);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr Tcl_SetVar(IntPtr interp, string varName, string newValue, int flags);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern void Tcl_SetStdChannel(IntPtr channel, int type);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern void Tcl_RegisterChannel(IntPtr interp, IntPtr channel);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr Tcl_GetStdChannel(int type);
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int Tcl_GetErrno();
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern unsafe char* Tcl_ErrnoId();
        [DllImport("tcl84.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern unsafe char* Tcl_ErrnoMsg(int errorCode);
    }
}
