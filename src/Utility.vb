' Converts a path to a physical one: slashes become the platform separator, drive-rooted and UNC
' paths come back unchanged, and other paths resolve through the current web request's server.
Imports System.IO
Imports System.Web
Public Class Utility

    Public Shared Function MapPath(ByVal path As String)

        Dim virtualPath As String

        virtualPath = path.Replace("/", IO.Path.DirectorySeparatorChar)

        If Not path Is Nothing Then
            If path.Length > 2 AndAlso virtualPath.Substring(1, 2) = ":\" OrElse virtualPath.StartsWith("\\") Then
                Return virtualPath
            Else
                Return HttpContext.Current.Server.MapPath(virtualPath)
            End If
        End If
    End Function
End Class
