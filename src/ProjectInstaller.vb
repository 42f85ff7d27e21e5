Imports System.ComponentModel
Imports System.Configuration.Install
''' <summary>
''' Installs ProfanityDelayService to run under the LocalSystem account.
''' </summary>
Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

End Class
