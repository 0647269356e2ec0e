Imports System.IO
Imports System.Data.SqlClient
Module GlobalFunctions


    ''' <summary>
    ''' The path is built once per process and cached in a Static variable. It sits under the
    ''' all-users application data folder, so a service account and interactive users resolve the
    ''' same folder.
    ''' </summary>
    Friend Function LocalAppDataPath() As String
        'makes it easy to change the storage files in future versions.
        Static fPath As String = Nothing

        If fPath Is Nothing Then
            'get the common application data path
            fPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            'put the assembly company information in the app data path
            fPath = IO.Path.Combine(fPath, My.Application.Info.CompanyName.Trim(Path.GetInvalidPathChars))
            'put the assembly product info in the app data path
            fPath = IO.Path.Combine(fPath, My.Application.Info.ProductName.Trim(Path.GetInvalidPathChars))
        End If

        Return fPath
    End Function
    Public Function StripFileNameOfInvalidChars(ByVal InputFileName As String) As String


        Return StripFileNameOfInvalidChars(InputFileName, String.Empty)


    End Function
    Public Function StripFileNameOfInvalidChars(ByVal InputFileName As String, ByVal ReplaceChar As Char) As String

        ' The one-argument overload passes String.Empty, which VB converts to ChrW(0). That value
        ' means delete invalid characters, not replace them. For example, "a:b" becomes "a_b" with
        ' "_" and "ab" without a replacement.
        Dim replacement As String = If(ReplaceChar = ChrW(0), String.Empty, CStr(ReplaceChar))
        Return Path.GetInvalidFileNameChars().Aggregate(InputFileName, Function(current, c) current.Replace(c.ToString(), replacement))


    End Function
    Private Function MakeSQLConnString(ByVal SQLServer As String, ByVal DbaseName As String, ByVal UseIntegrated As Boolean, ByVal UserName As String, ByVal Pword As String) As String




        Dim connStringBuilder As New SqlConnectionStringBuilder

        '0.9.9.1 set app name to assembly name
        connStringBuilder.ApplicationName = My.Application.Info.ProductName
        '0.9.9.1 5 sec connect timeout
        connStringBuilder.ConnectTimeout = 5
        connStringBuilder.DataSource = SQLServer
        connStringBuilder.InitialCatalog = DbaseName
        ' With integrated security the service's own Windows account is used. Otherwise the user
        ' name and password are placed into the returned string.
        If UseIntegrated Then
            connStringBuilder.IntegratedSecurity = True
        Else
            connStringBuilder.IntegratedSecurity = False
            connStringBuilder.UserID = UserName
            connStringBuilder.Password = Pword
        End If
        Return connStringBuilder.ConnectionString
    End Function
End Module
