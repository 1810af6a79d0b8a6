' Reads a comma-separated text column from an SQL reader as a list of strings.
Imports Pelvera.Office.Application.Logging

Module SqlDataReaderExtensions
    ''' <summary>
    ''' Split without trimming, so "5, 7" gives "5" and " 7". Empty text, DBNull or a read error
    ''' gives an empty list, and errors are logged.
    ''' </summary>
    Public Function GetStringList(ByVal rdr As System.Data.SqlClient.SqlDataReader, ByVal ordinal As Integer) As List(Of String)
        Dim columnText As String
        Try
            columnText = rdr.GetString(ordinal)

            If Not String.IsNullOrEmpty(columnText) Then
                Return New List(Of String)(columnText.Split(","c))
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlDataReaderExtensions", "GetStringList", ordinal, ex.Message)
        End Try

        Return New List(Of String)()
    End Function
End Module
