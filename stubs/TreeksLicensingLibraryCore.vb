' Stand-in for the licensing client library and its licence server: it ALWAYS REFUSES (no licence ever loads).
' Members as the service calls them:
'   TreeksLicensingLibraryCore.TLLInterface.TLLInterface
'     New(initChunk As Byte(), key As String)
'     ReadOnly MyLicense As TreeksLicensingLibraryCore.core.LicenseData   (always Nothing)
'     ReadOnly HWID As TreeksLicensingLibraryCore.TLLInterface.HardwareID
'     Register(licenceFile As String)                 loads nothing
'     ActivateTrial(ownerName As String) As String    a refusal text
'     ActivateSerial(serialNumber As String) As String a refusal text
'   HardwareID: ActualHardwareID As String (stable id of this machine), EnableVMwareDistinctMode As Boolean
'   core.LicenseData: IsDemo, OwnerName, SerialNumber, ExpirationDateEnabled, ExpirationDate As String, AllowedFeatures
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace TreeksLicensingLibraryCore.core

    ''' <summary>
    ''' The shape of a licence as the service reads it. No instance is ever made by the stand-in.
    ''' </summary>
    Public Class LicenseData
        Public Property IsDemo As Boolean
        Public Property OwnerName As String
        Public Property SerialNumber As String
        Public Property ExpirationDateEnabled As Boolean
        Public Property ExpirationDate As String
        Public Property AllowedFeatures As New List(Of String)
    End Class

End Namespace

Namespace TreeksLicensingLibraryCore.TLLInterface

    ''' <summary>
    ''' Hardware id of this machine: a SHA-256 of /etc/machine-id (or of the machine name when that file is missing).
    ''' </summary>
    Public Class HardwareID
        Public Property EnableVMwareDistinctMode As Boolean

        Public ReadOnly Property ActualHardwareID As String
            Get
                Dim source As String = Environment.MachineName
                Try
                    If File.Exists("/etc/machine-id") Then
                        source = File.ReadAllText("/etc/machine-id").Trim()
                    End If
                Catch ex As Exception
                End Try
                Using sha As SHA256 = SHA256.Create()
                    Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(source))
                    Return BitConverter.ToString(hash, 0, 16).Replace("-", "")
                End Using
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Licensing client that never holds a licence: MyLicense stays Nothing, Register loads nothing and
    ''' every activation is refused.
    ''' </summary>
    Public Class TLLInterface
        Private ReadOnly _hwid As New HardwareID

        Public Sub New(initChunk As Byte(), key As String)
        End Sub

        Public ReadOnly Property MyLicense As TreeksLicensingLibraryCore.core.LicenseData
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property HWID As HardwareID
            Get
                Return _hwid
            End Get
        End Property

        Public Sub Register(licenceFile As String)
        End Sub

        Public Function ActivateTrial(ownerName As String) As String
            Return "Trial version has expired."
        End Function

        Public Function ActivateSerial(serialNumber As String) As String
            Return "Your license has been revoked. Please contact support."
        End Function
    End Class

End Namespace
