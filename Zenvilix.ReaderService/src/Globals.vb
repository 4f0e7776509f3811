' Builds the file path and SQL Server connection string the service shares. The common application
' data folder is worked out once and cached in a static local, with the company and product names
' stripped of characters that are invalid in a folder name. The connection string comes from five
' configured values passed to a private builder, which sets a short timeout and uses either
' Windows or SQL credentials.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq

Module Globals

    ''' <summary>
    ''' Gets the common application data path for the application.
    ''' </summary>
    ''' <returns>A String representing the common application data String for application.</returns>
    Public Function GetCommonAppDataPath() As String
        ' A Static local keeps its value between calls, so the path is built on the first call
        ' only and reused after that.
        Static CommonAppDataPath As String = Nothing
        If CommonAppDataPath Is Nothing Then
            'Set the Base Path
            CommonAppDataPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            'Add Company Name
            CommonAppDataPath = System.IO.Path.Combine(CommonAppDataPath, Globals.CleanFileName(My.Application.Info.CompanyName))
            'Add the App Name
            CommonAppDataPath = System.IO.Path.Combine(CommonAppDataPath, Globals.CleanFileName(My.Application.Info.ProductName))

        End If
        Return CommonAppDataPath
    End Function

    Public Function CleanFileName(fileName As String) As String
        ' Aggregate starts from fileName and removes each invalid character in turn from the
        ' running result, e.g. "a:b?c" becomes "abc". A Nothing fileName throws when Replace is
        ' first called on it.
        Return Path.GetInvalidFileNameChars().Aggregate(fileName, Function(current, character) current.Replace(character.ToString(), String.Empty))
    End Function

    Public Function CleanFileName(fileName As String, ReplacementChar As Char) As String
        ' Replaces rather than removes, so the length is kept, e.g. "a:b" with '_' gives "a_b".
        Return Path.GetInvalidFileNameChars().Aggregate(fileName, Function(current, character) current.Replace(character.ToString(), ReplacementChar))
    End Function

    Friend Function GetCabineTrackLocalSqlConnectionString() As String
        Return GetSqlConnectionString(App.Configuration.SQLCabineTrackLocalDataSource, App.Configuration.SQLCabineTrackLocalInitialCatalog, App.Configuration.SQLCabineTrackLocalIntegratedSecurity, App.Configuration.SQLCabineTrackLocalUser, App.Configuration.SQLCabineTrackLocalPassword)
    End Function

    ''' <summary>
    ''' User and Password are used only when IntegratedSecurity is False.
    ''' </summary>
    Private Function GetSqlConnectionString(DataSource As String, InitialCatalog As String, IntegratedSecurity As Boolean, User As String, Password As String) As String
        Dim sb As New SqlClient.SqlConnectionStringBuilder
        sb.ApplicationName = My.Application.Info.ProductName
        ' A five-second timeout makes a missing or unreachable server fail quickly.
        sb.ConnectTimeout = 5
        sb.DataSource = DataSource
        sb.InitialCatalog = InitialCatalog
        If IntegratedSecurity = True Then
            sb.IntegratedSecurity = True
        Else
            sb.IntegratedSecurity = False
            sb.UserID = User
            sb.Password = Password
        End If
        Return sb.ConnectionString

    End Function

End Module
