Imports System.Security
Imports System.Security.Permissions
Imports System.IO

Class PSetXML


    Public Shared Sub Main()
        ' Create a custom permission. 
        Dim myPermission As New _
            SecurityPermission(PermissionState.Unrestricted)

        ' Add the custom permission to a permission set. 
        Dim ps As New NamedPermissionSet("MyPermissionSet", _
        PermissionState.None)

        ps.Description = _
            "Permission set containing my custom permission"

        ps.AddPermission(myPermission)

        ' Write an XML representation of the permission set 
        ' to a file.
        Dim sw As New StreamWriter("mypermissionset.xml")
        sw.Write(ps.ToXml().ToString())
        sw.Close()

    End Sub

End Class
