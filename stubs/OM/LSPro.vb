' Stand-in for the OM directory and sign-in server, which cannot be had here. It reads its users
' from the plain text file that the appSetting "OMUsersFile" names (relative to the application's
' base folder); a user's photo is <key>.jpg beside that file. Tokens are the ones it issued at
' sign-in and live as long as the process.
Imports System.Configuration
Imports System.IO

Public Enum Gender
    Male
    Female
End Enum

Public Class User
    Public Property UserKey As String
    Public Property Username As String
    Public Property DisplayName As String
    Public Property Gender As Gender
    Public Property IsAdmin As Boolean
End Class

Public Class LSPro

    Private Shared ReadOnly Tokens As New Dictionary(Of String, String)

    Private Shared Function UsersFile() As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("OMUsersFile")))
    End Function

    ' Each line: key|user name|password|display name|gender|admin flag; lines starting with # are comments.
    Private Shared Function ReadUsers() As List(Of String())
        Return (From line In File.ReadAllLines(UsersFile())
                Where line.Trim <> "" AndAlso Not line.StartsWith("#")
                Select line.Split("|"c)).ToList()
    End Function

    Private Shared Function ToUser(fields As String()) As User
        Return New User With {.UserKey = fields(0), .Username = fields(1), .DisplayName = fields(3),
                              .Gender = [Enum].Parse(GetType(Gender), fields(4)), .IsAdmin = Boolean.Parse(fields(5))}
    End Function

    Private Shared Function IsIssued(accessToken As String) As Boolean
        SyncLock Tokens
            Return accessToken IsNot Nothing AndAlso Tokens.ContainsKey(accessToken)
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a new access token and sets user, or Nothing for an unknown name or a wrong password.
    ''' </summary>
    Public Shared Function SignIn(userName As String, password As String, ByRef user As User) As String
        Dim fields = ReadUsers().FirstOrDefault(Function(f) String.Equals(f(1), userName, StringComparison.OrdinalIgnoreCase) AndAlso f(2) = password)
        If fields Is Nothing Then Return Nothing
        user = ToUser(fields)
        Dim token = Guid.NewGuid().ToString("N")
        SyncLock Tokens
            Tokens(token) = user.UserKey
        End SyncLock
        Return token
    End Function

    Public Shared Function GetAllUsers(accessToken As String) As User()
        If Not IsIssued(accessToken) Then Return New User() {}
        Return ReadUsers().Select(AddressOf ToUser).ToArray()
    End Function

    Public Shared Function GetUser(accessToken As String, userKey As String) As User
        Return GetAllUsers(accessToken).FirstOrDefault(Function(u) u.UserKey = userKey)
    End Function

    Public Shared Function GetUserPhoto(accessToken As String, userKey As String) As Byte()
        If GetUser(accessToken, userKey) Is Nothing Then Return Nothing
        Dim photo = Path.Combine(Path.GetDirectoryName(UsersFile()), userKey & ".jpg")
        Return If(File.Exists(photo), File.ReadAllBytes(photo), Nothing)
    End Function

End Class
