Imports System.Security.Cryptography

''' <summary>
''' User record whose constructor gives each new instance a fresh random GUID string in _guid,
''' separate from the integer Id.
''' </summary>
Public Class bdsuser
    Public Property _guid As String
    Public Property Id As Integer
    Public Property isAdmin As Boolean = False
    Public Property adUser As Boolean = False
    Public Property players As String
    Public Property adGroup As Boolean = False

    Public Sub New()
        ' ToString yields the 36-character hyphenated form, so each new object gets its own key
        ' even before Id is assigned.
        Me._guid = Guid.NewGuid().ToString
    End Sub

    Public Property Username As String
    Public Property Password As String
End Class
''' <summary>
''' Certificate metadata record that, like bdsuser, receives a new GUID string on construction;
''' isActive starts False.
''' </summary>
Public Class sslcertificates
    Public Property _guid As String
    Public Property Id As Integer
    Public Property CommonName As String
    Public Property Organization As String
    Public Property Issuer As String
    Public Property IssueDate As Date
    Public Property ExpirationDate As Date
    Public Property KeyUsage As String
    Public Property EncryptionStrength As Integer
    Public Property SignatureAlgorithm As String
    Public Property SerialNumber As String
    Public Property Status As String
    Public Property isActive As Boolean = False

    Public Sub New()
        Me._guid = Guid.NewGuid().ToString
    End Sub

    Public Property Filename As String
    Public Property Password As String
End Class
