using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using System.Web.Services;
using Microsoft.Web.Administration;
using orAspWebRoot.Tcl;

using System.Xml.Serialization;

// Server side implementation for or Asp Web Root.
namespace orAspWebRoot
{
    public class _Default : System.Web.UI.Page 
{
    protected int ThreadId;
    protected string ApplicationId = "";		
    protected string DomainId = "";		
    protected string ThreadInfo = "";		

    static private bool mIsSetPathMapsInTclInterpreter = false;
		
    // Host a method called methodLabel
    protected void Page_Load(object sender, System.EventArgs e)
    {       
        // Not a required init files(s)
        if (Global.mIsStartupScriptInitCorrect == 0)
        {
            string resultString = " Server Init Failed. Error Code: 0x00F0F0";
            Logger.Log(Logger.LogSeverity.Critical, "Request received on server without proper server initialization from client: " + Session.SessionID);

            HttpContext.Current.Response.Write(resultString);
            HttpContext.Current.Response.End();
            return;
        }

        string methodLabel = Request["methodLabel"];
        string methodParam = Request["methodParams"];

        Logger.Log(Logger.LogSeverity.Regular, "Request received from client: "
                + Session.SessionID
                + " for " + methodLabel + " " + methodParam);

        if (methodLabel == "executeTcl")
        {
            Tcl_Interpreter interpreter = null;
            string tclResult = "";


            MapDirectories();

            // The first call to GetInterpreter creates the shared
            // instance of Tcl_Interpreter.
            interpreter = Tcl_Interpreter.GetInterpreter();

            // One command, its words as the client gave them, with the session id as its last word.
            interpreter.Tcl_EvalListPermitted(methodParam, Session.SessionID, ref tclResult);

            HttpContext.Current.Response.Write(tclResult);
            HttpContext.Current.Response.End();
        }
    }

    // <OR15197303>
    // This function maps the virtual directories available on the server to 
    // their corresponding physical paths and sends the information to the 
    // tcl interpretter so that it may build its path map given this 
    // information instead of relying on a hard coded set of mapping.
    static private void MapDirectories()
    {		
        // Don't perform this operation if the mapping has already been done
        if (mIsSetPathMapsInTclInterpreter == true)
        {
            return;
        }

        // Generate an up to date dictionary of virtual directories mapped to their physical paths
        Dictionary<string, string> lDirs = new Dictionary<string, string>();

        // Try to use the IIS 7 vritual path info to generate the directories
        ReadVirtualDirectories( lDirs );

        // We don't want to start a new interpretter here, we want to use the existing
        // interpretter. Use the Tcl_Interpreter.GetInterpreter class to get the exisitng one
        // without starting a new instance
        Tcl_Interpreter lInterpreter = Tcl_Interpreter.GetInterpreter();

        // Call the method on the interpretter to set the path map using the directory
        // informationr retrieved from the server.
        lInterpreter.Tcl_SetVirtualDirPaths( lDirs );

        // Set the flag indicating that we've mapped the directories to prevent 
        // having to do it over and over again.
        mIsSetPathMapsInTclInterpreter = true;
    }

    // Read the physical directories below the server root
    static private void ReadPhysicalDirectories( Dictionary<string, string> pDirs )
    {        
        string lServerRootDirectory = HttpContext.Current.Server.MapPath( "~" );

        string[] lDirectories = Directory.GetDirectories( lServerRootDirectory );
        foreach( string lDirectory in lDirectories )
        {
            // Store a path (converted from physical to virtual) that maps to the physical path
            string lPath = VirtualPathUtility.ToAppRelative( lDirectory );
            pDirs[ lPath ] = lDirectory;
        }
    }

    // Popluate a dictionary with the virtual directory paths that map to their physical ones
    static private void ReadVirtualDirectories( Dictionary<string, string> pDirs )
    {
        string lSiteName = System.Web.Hosting.HostingEnvironment.SiteName;
        string lAppVirtualPath = System.Web.Hosting.HostingEnvironment.ApplicationVirtualPath;

        ConfigurationElementCollection lVirtualDirs = GetVirtualDirectories(lSiteName, lAppVirtualPath);        
        if (lVirtualDirs == null)
        {
            return;
        }
        foreach (ConfigurationElement lVirtualDir in lVirtualDirs)
        {				
            pDirs[ lVirtualDir["path"].ToString() ] = lVirtualDir["physicalPath"].ToString() ;
        }
    }


    // Use the IIS 7 methods to read the configured virtual directories
    // that are available on this server.
    static private ConfigurationElementCollection GetVirtualDirectories( string siteName, string applicationPath )
    {
        ConfigurationSection section = WebConfigurationManager.GetSection( "system.applicationHost/sites" );
        ConfigurationElement siteElement = Find( section.GetCollection(), "name", siteName );
        if( null == siteElement )     
        {
            Logger.Log( Logger.LogSeverity.Critical, "The server failed to get the site name element " + siteName + " for the virtual directories");
            return null;
        }         
		
        ConfigurationElement appElement = Find( siteElement.GetCollection(), "path", applicationPath );
        if ( null == appElement )
        {
            Logger.Log( Logger.LogSeverity.Critical, "The server failed to get the application name element " + applicationPath + " for the virtual directories");
            return null;
        }      

        return appElement.GetCollection();	
    }

    static private ConfigurationElement Find( ConfigurationElementCollection collection, string attributeName, string attributeValue )
    {
        foreach( ConfigurationElement element in collection )
        {
            if ( String.Equals( attributeValue, ( string )element[ attributeName ], StringComparison.OrdinalIgnoreCase ) )
            {
                return element;
            }
        }
        return null;
    }

	// </OR15197303>
}
}
