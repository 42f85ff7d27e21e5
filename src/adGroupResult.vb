' Carries an error message alongside a DirectorySearcher as one result object.
Imports System.DirectoryServices

Public Class adGroupResult
    Public [Error] As String
    Public ds As DirectorySearcher
End Class
