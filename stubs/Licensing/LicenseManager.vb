' Stands in for the licensing component (LicenseComponents.LicenseManager). It is an evaluation
' copy and nothing else: it is never a full licence, it accepts and makes no key, and no setting,
' date, file or argument turns it into one. The first use records the first run in the file
' EvaluationFirstRun.txt (the date as yyyy-MM-dd) under the licence folder the caller passes; the
' evaluation days are counted from it, and once they are over the evaluation is expired.
Namespace LicenseComponents

    Public Class LicenseManager
        ''' <summary>Length of the evaluation, in days.</summary>
        Public Const EvaluationDays As Integer = 30
        ''' <summary>Records that an evaluation copy exports and prints.</summary>
        Public Const EvaluationRecordLimit As Integer = 10
        Public Const FirstRunFileName As String = "EvaluationFirstRun.txt"

        ''' <summary>Status values that ValidateLicense returns (the callers' EvalTypeEnum values).</summary>
        Public Const StatusExpired As Integer = 0
        Public Const StatusEvaluation As Integer = 1

        Protected ProductName As String = ""
        Protected ProductCode As String = ""
        Protected Version As String = ""
        Protected LicenseFolder As String = ""

        Public Sub SetProductName(ByVal name As String)
            ProductName = name
        End Sub

        Public Sub SetProductCode(ByVal code As String)
            ProductCode = code
        End Sub

        Public Sub SetVersion(ByVal productVersion As String)
            Version = productVersion
        End Sub

        Public Sub SetLicenseFolder(ByVal folder As String)
            LicenseFolder = folder
        End Sub

        ''' <summary>
        ''' StatusEvaluation while the evaluation days last, StatusExpired after. The edition and
        ''' version name the product only: an evaluation copy checks no key.
        ''' </summary>
        Public Function ValidateLicense(ByVal edition As String, ByVal productVersion As String, ByVal mode As Integer) As Integer
            If IsExpired() Then Return StatusExpired
            Return StatusEvaluation
        End Function

        ''' <summary>
        ''' True while this copy is registered for use, that is while the evaluation recorded under
        ''' the licence folder is not over (the task runner reads an unregistered copy as expired).
        ''' A full registration does not exist here.
        ''' </summary>
        Public Function IsRegistered() As Boolean
            Return Not IsExpired()
        End Function

        Public Function GetEvaluationDays() As Integer
            Return EvaluationDays
        End Function

        Public Function GetRecordLimit() As Integer
            Return EvaluationRecordLimit
        End Function

        ''' <summary>Day of the evaluation today: 1 on the first run's day.</summary>
        Public Function GetCurrentDay() As Integer
            Dim firstRun As Date = ReadFirstRun()
            If firstRun = Date.MaxValue Then Return EvaluationDays + 1
            Return CInt((Date.Today - firstRun).TotalDays) + 1
        End Function

        ''' <summary>
        ''' True once the evaluation days are over, and also when the recorded first run can't be
        ''' read or lies in the future (the clock was set back).
        ''' </summary>
        Public Function IsExpired() As Boolean
            Return ReadFirstRun() > Date.Today OrElse GetCurrentDay() > EvaluationDays
        End Function

        Public Function GetLicenseDisplayName() As String
            Return "Evaluation License"
        End Function

        Public Function GetLicenseDescription() As String
            If IsExpired() Then Return "The " & EvaluationDays & "-day evaluation period is over. "
            Return "Evaluation copy: day " & GetCurrentDay() & " of " & EvaluationDays & ". "
        End Function

        ''' <summary>The recorded first run, recorded now if there is none; Date.MaxValue when it can't be read.</summary>
        Private Function ReadFirstRun() As Date
            If String.IsNullOrEmpty(LicenseFolder) Then Throw New InvalidOperationException("No licence folder is set.")
            Dim filePath As String = Path.Combine(LicenseFolder, FirstRunFileName)
            If Not File.Exists(filePath) Then
                Directory.CreateDirectory(LicenseFolder)
                File.WriteAllText(filePath, Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            End If
            Dim firstRun As Date
            If Date.TryParseExact(File.ReadAllText(filePath).Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, firstRun) Then
                Return firstRun
            End If
            Return Date.MaxValue
        End Function
    End Class

End Namespace
