''' <summary>
''' One report header line ("Report Name", "Scope", ...) that goes with a mailed report.
''' </summary>
Public Class MailHeader
    Public Property Header_Name As String
    Public Property Header_Value As String

    Public Sub New(ByVal HeaderName As String, ByVal HeaderValue As String)
        Header_Name = HeaderName
        Header_Value = HeaderValue
    End Sub
End Class

''' <summary>
''' Result of a send. The values are those of Pelvera.PELMEDOR.Common.EmailStatus, which the
''' callers assign the result to.
''' </summary>
Public Enum EMailStaus
    None = -1
    Success = 0
    Failure = 1
    Cancel = 3
End Enum
