Imports OM.LSPro

''' <summary>
''' Session and cookie names shared across the portal; members of a Module are usable without
''' qualifying them. Changing a value means entries already stored under the old string are no
''' longer found, and every value must stay distinct.
''' </summary>
Public Module ModCommon

#Region "Constants"

    ''' <summary>
    ''' Key Used to reference user name object in session
    ''' </summary>
    Public Const OfficeWallUserNameKey As String = "OfficeWallOMUserName"
    ''' <summary>
    ''' Key Used to reference user object in session
    ''' </summary>
    Public Const OfficeWallUserKey As String = "OfficeWallOMUserKey"
    ''' <summary>
    ''' Key Used to reference session object in session
    ''' </summary>
    Public Const OfficeWallSessionKey As String = "OfficeWallOMSessionKey"
    ''' <summary>
    ''' Key Used to reference user display name in session
    ''' </summary>
    Public Const OfficeWallDisplayNameKey As String = "OfficeWallOMDisplayName"
    ''' <summary>
    ''' Key Used to reference if current user is admin in session
    ''' </summary>
    Public Const OfficeWallIsAdminKey As String = "OfficeWallOMIsAdmin"
    ''' <summary>
    ''' Key Used to reference Authentication Cookie
    ''' </summary>
    Public Const CookieKey As String = "OFFICEWALLAUTH"

    ''' <summary>
    ''' Key Used to reference Username Cookie
    ''' </summary>
    Public Const CookieUserNameKey As String = "OFFICEWALLUSERNAME"

    ''' <summary>
    ''' Key Used to reference Password Cookie
    ''' </summary>
    Public Const CookiePasswordKey As String = "OFFICEWALLPASSWORD"

#End Region

End Module
