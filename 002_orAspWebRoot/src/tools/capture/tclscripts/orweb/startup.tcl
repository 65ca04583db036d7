# Server startup script of orAspWebRoot, sourced by the server's Tcl interpreter at start.
# Open sessions and the virtual directory map are kept in globals that a client's command can
# read; the server runs a client's command as one command, with the session id as its last word,
# as in methodParams "apply {sid {set ::orSessions}}" or "apply {sid {array get ::orVirtualDirs}}".

set ::orSessions {}
array set ::orVirtualDirs {}

proc _calrebexOrServerInit {} {
    return 8157
}

proc _calrebexOrServerEnd {} {
    puts "Server end, open sessions: $::orSessions"
}

proc _calrebexOrSessionInit {sid} {
    lappend ::orSessions $sid
}

proc _calrebexOrSessionEnd {sid} {
    set ::orSessions [lsearch -all -inline -not -exact $::orSessions $sid]
}

proc _calrebexOrVirtualDirSet {virtualDir physicalPath} {
    set ::orVirtualDirs($virtualDir) $physicalPath
}
