' Stand-in for the commercial SIP SDK's namespace Ozeki.Common, written from the calls in src/PhoneForm.vb.
Namespace Ozeki.Common
    Public Class LicenseManager
        Public Shared ReadOnly Property Instance As New LicenseManager()

        ' The stand-in holds no licence keys, makes none, and unlocks nothing with what it is given.
        Public Sub SetLicense(id As String, key As String)
        End Sub
    End Class

    ' What the stand-in throws for its own failures.
    Public Class SDKException
        Inherits Exception

        Public ReadOnly Property ErrorCode As Integer

        Public Sub New(message As String, errorCode As Integer)
            MyBase.New(message)
            Me.ErrorCode = errorCode
        End Sub
    End Class
End Namespace
