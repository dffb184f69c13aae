' Finds the per-machine settings folder path once and caches it, and builds SQL Server connection
' strings from a server, a catalog and a choice of credentials.
Imports System.IO

Namespace AppDataHelpers
Module AppDataPaths
    Friend Function CommonAppDataPath() As String
        ' Static keeps the value between calls, so the folder lookup and path combining run only
        ' on the first call; later calls return the cached string.
        Static appDataPath As String = Nothing
        If appDataPath Is Nothing Then
            appDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            appDataPath = Path.Combine(appDataPath, ApplicationIdentity.Info.CompanyName.Trim(Path.GetInvalidPathChars))
            appDataPath = Path.Combine(appDataPath, ApplicationIdentity.Info.ProductName.Trim(Path.GetInvalidPathChars))
        End If
        Return appDataPath
    End Function

    Private Function BuildConSTR(serverName As String, catalog As String, useIntSecurity As Boolean, userCode As String, pWord As String) As String

        Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder()
        builder.ApplicationName = ApplicationIdentity.Info.ProductName
        ' ConnectTimeout is in seconds, so an unreachable server fails after about five seconds.
        builder.ConnectTimeout = 5
        builder.DataSource = serverName
        builder.InitialCatalog = catalog
        ' With integrated security the Windows identity is used, so the user and password are set
        ' only on the SQL login branch.
        If (useIntSecurity) Then
            builder.IntegratedSecurity = True
        Else
            builder.IntegratedSecurity = False
            builder.UserID = userCode
            builder.Password = pWord
        End If

        Return builder.ConnectionString
    End Function
End Module
End Namespace
