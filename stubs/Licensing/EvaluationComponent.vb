' Stands in for the licensing component (the class __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95
' that PelveraPELMEDOR Common calls). Its members carry the names the callers use and do what LicenseManager
' does: an evaluation copy only, never registered, no key accepted or made.
Namespace __nd516e8a2a468459ad2126239

    Public Class __n7f6da546940e236f99d92d95
        Inherits LicenseComponents.LicenseManager

        ''' <summary>Called when the user moves the application data folder (old path, new path).</summary>
        Public Delegate Sub Xt53B(ByVal oldPath As String, ByVal newPath As String)
        ''' <summary>Called after an activation with the new licence type; activation never succeeds here.</summary>
        Public Delegate Sub __ne5d4e8f8fe3257fa1bfb963f(ByVal newLicenseType As __n1c46d5f1dd713e11838ae543)

        ''' <summary>The licence types this component reports (values of the callers' EvalTypeEnum).</summary>
        Public Enum __n1c46d5f1dd713e11838ae543
            Expired = 0
            Evaluation = 1
        End Enum

        Private _copyright As String = ""

        Public Sub __n0286482454c0813bfd5263ee(ByVal name As String)
            SetProductName(name)
        End Sub

        Public Sub __nd14631f94615b613f290892d(ByVal code As String)
            SetProductCode(code)
        End Sub

        Public Sub mKNqpZ(ByVal productVersion As String)
            SetVersion(productVersion)
        End Sub

        Public Sub p9q9mZ(ByVal folder As String)
            SetLicenseFolder(folder)
        End Sub

        Public Sub bfoznZ(ByVal copyright As String)
            _copyright = copyright
        End Sub

        ''' <summary>Takes the product's name and version as one text; an evaluation copy needs nothing from it.</summary>
        Public Sub GTOzg(ByVal productIdentity As String, ByVal flag As Boolean)
        End Sub

        ''' <summary>Registration: an evaluation copy registers nothing, so the licence type is 0.</summary>
        Public Function __n4fe53649a29863a462d8c79d() As Integer
            Return 0
        End Function

        Public Function __nbb621e6121d9ca98affb6f48(ByVal edition As String, ByVal productVersion As String, ByVal mode As Integer) As Integer
            Return ValidateLicense(edition, productVersion, mode)
        End Function

        Public Function VNFoK() As Boolean
            Return IsExpired()
        End Function

        Public Function BkbC8Z() As Integer
            Return GetEvaluationDays()
        End Function

        Public Function __nefea3e54b8515fe4cbbe4b68() As Integer
            Return GetCurrentDay()
        End Function

        Public Function __n7390a68492a000ed9d32d236() As Integer
            Return GetRecordLimit()
        End Function

        Public Function __n60bd128676de680ef6b23239() As String
            Return GetLicenseDescription()
        End Function

        Public Function __n6e6aca1edcbdccfba2467203() As String
            Return GetLicenseDisplayName()
        End Function

        ''' <summary>The licensee: an evaluation copy has none.</summary>
        Public Function __n6b33a9cdf27eec731fdabf51() As String
            Return ""
        End Function

        ''' <summary>
        ''' Shows the About and activation dialog with the licence state and the product details
        ''' passed in. Activation there always fails, so licenseActivated is never called.
        ''' </summary>
        Public Sub __n1eede465b46bdf8838ff9711(ByVal parent As IWin32Window, ByVal showAtStartup As Boolean, ByVal productLogo As Image, ByVal programFolder As String, ByVal applicationFolder As String, ByVal dataFolder As String, ByVal productFolderName As String, ByVal startupFlag As Boolean, ByVal folderChanged As Xt53B, ByVal licenseActivated As __ne5d4e8f8fe3257fa1bfb963f)
            Dim state As String
            If IsExpired() Then
                state = "Your " & GetLicenseDisplayName() & " has expired: the " & GetEvaluationDays() & "-day evaluation period is over."
            Else
                state = "Evaluation version: day " & GetCurrentDay() & " of " & GetEvaluationDays() & ". It exports and prints only the first " & GetRecordLimit() & " records."
            End If
            Dim details As String = ProductName & vbCrLf & "Version " & Version & vbCrLf & _copyright & vbCrLf & vbCrLf & state & vbCrLf & vbCrLf & _
                "Program folder: " & programFolder & vbCrLf & "Application folder: " & applicationFolder & vbCrLf & "Data folder: " & dataFolder
            Using dialog As New LicenseDialog(ProductName, details, productLogo, Not IsExpired())
                dialog.ShowDialog(parent)
            End Using
        End Sub
    End Class

End Namespace
