' Stand-in for the FENROTOR World licence service (FENROTOR_World.License), which can't be had here.
' It always refuses: no call answers the licensed token, IsPurchaseTrial is False and every
' activation key is refused, so the tool runs in trial mode.

Namespace Global.FENROTOR_World

    Public Class LicenseOptions
        Public Property AppPath As String
        Public Property iCode As String
        Public Property ProductName As String
        Public Property ProductVersion As Version
        Public Property AcadAppCOM As Object
        Public Property SpecialKey As String
        Public Property AlternativeMessage1 As String
    End Class

    Public Class License
        Private Const Refused As String = "Refused"
        Private mOptions As LicenseOptions

        Public Shared Function NewLicense(options As LicenseOptions, activationKey As String) As License
            Return New License With {.mOptions = options}
        End Function

        Public Function Licensed(showMessage As Boolean, checkOnline As Boolean, allowTrial As Boolean) As String
            Return Refused
        End Function

        Public ReadOnly Property TrialOK As String
            Get
                Return Refused
            End Get
        End Property

        Public ReadOnly Property IsPurchaseTrial As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function EnterActivationKey(key As String, mode As Integer) As String
            MessageBox.Show("The licence service refused the activation. " & mOptions.AlternativeMessage1, mOptions.ProductName)
            Return Refused
        End Function
    End Class

End Namespace
