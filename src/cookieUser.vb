Imports LiteDB

''' <summary>
''' Every flag starts False, so a new instance counts as unverified and logged out.
''' </summary>
Public Class CookieUser

    'This is for auto login and password validation
    Public isPasswordVerified As Boolean = False
    Public isSelectorVerified As Boolean = False
    Public isExpiryDateVerified As Boolean = False
    Public cookie As RPCookie
    Public isLoggedIn As Boolean = False


End Class
