' Keeps one shared license object and wraps its checks. Init must run first, because every other
' function uses JTBW_License. Licensed, TrialOK and EnterActKey pass only when the library's
' result equals the token from const_Licensed, while IsPurchased returns the library's flag as it
' is.
Imports FENROTOR_World

Module md_License
    'Global JTBW_License object
    Friend JTBW_License As License
    Public Sub Init()
        Toolbox.Commons1.Activate("YOUR_ACTIVATION_KEY")
        JTBW_License = License.NewLicense(New LicenseOptions With {.AppPath = My.Application.Info.DirectoryPath,
                           .iCode = "YOUR_APP_CODE",
                           .ProductName = ThisAssemblyInfo().ProductName,
                           .ProductVersion = ThisAssemblyInfo().Version,
                           .AcadAppCOM = Nothing,
                           .SpecialKey = "YOUR_SPECIAL_KEY",
                           .AlternativeMessage1 = "Trial license usage is limited within sample dst files in application folder."},
                           "YOUR_ACTIVATION_KEY")
    End Sub

    Public Function Licensed() As Boolean
        Return JTBW_License.Licensed(False, False, True) = const_Licensed()
    End Function

    Public Function TrialOK() As Boolean
        Return JTBW_License.TrialOK = const_Licensed()
    End Function

    Public Function IsPurchased() As Boolean
        Return JTBW_License.IsPurchaseTrial
    End Function

    Public Function EnterActKey() As Boolean
        Return JTBW_License.EnterActivationKey("", 0) = const_Licensed()
    End Function

    Private Function const_Licensed() As String
        Return "YOUR_LICENSE_TOKEN"
    End Function

    ''' <summary>
    ''' Reads the product name and version from the running assembly's attributes; Init calls it
    ''' twice and builds a new wrapper each time.
    ''' </summary>
    Private Function ThisAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    End Function
End Module
