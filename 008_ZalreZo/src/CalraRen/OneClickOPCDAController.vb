Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
'OPCDA server browse, discovery, and tag creation for configuration
Public Class OneClickOPCDAController
    Inherits RESTControllerBase

    '--Discover OPCDA servers
    <Route("opcdaservers")>
    <HttpGet()>
    Public Function Servers(<FromQuery> Optional node As String = "", <FromQuery> Optional spec As String = "all", <FromQuery> Optional conn As String = "") As IActionResult
        ' spec defaults to "all"; an omitted node or conn is passed on as an empty string, not
        ' Nothing.
        Return OneClickOPCDACore.Servers(session, node, spec, conn)
    End Function
          
    '--Browse items within an OPCDA server
    <Route("opcdabrowse/{server}")>
    <HttpGet()>
    Public Function Browse(server As String, <FromQuery> Optional node As String = "", <FromQuery> Optional path As String = "", <FromQuery> Optional conn As String = "") As IActionResult
        ' The core takes node before server, the reverse of this method's parameter order.
        Return OneClickOPCDACore.Browse(session, node, server, path, conn)
    End Function
            
    '--Create new OPCDA tags in the specified group (creates variables if they do not exist)
    <Route("opcdabrowse/addtags/{server}")>
    <HttpPost()>
    Public Function AddTags(server As String, <FromBody> items As List(Of Messages.OPCDAItemNode), <FromQuery> Optional node As String = "", <FromQuery> Optional taggroup As String = "", <FromQuery> Optional updaterate As Double = 1,
                             <FromQuery> Optional datatype As String = "", <FromQuery> Optional autotype As Boolean = True, <FromQuery> Optional conn As String = "") As IActionResult

        ' Same node-before-server order; items go last, datatype defaults to "" and autotype to
        ' True.
        Return OneClickOPCDACore.AddTags(session, node, server, taggroup, updaterate, datatype, autotype, conn, items)
    End Function
End Class
End Namespace
