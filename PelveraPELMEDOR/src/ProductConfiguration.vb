Imports System.Xml.Serialization
Imports System.Configuration
Imports System.IO

Public Class ProductConfiguration
    ''' <summary>
    ''' XML-serializable settings record; its single CommonAppDataPath field is written as an
    ''' element of that name.
    ''' </summary>
    <Serializable(), XmlRoot()> _
    Public Class Configuration
        <XmlElement("CommonAppDataPath")> _
        Public CommonAppDataPath As String
    End Class

    Public NotInheritable Class ConfigurationManager
        ''' <summary>
        ''' Shared state that Serialize writes out and Deserialize replaces; callers read and change
        ''' it directly between those calls.
        ''' </summary>
        Public Shared ProductConfig As New Configuration

        ''' <summary>
        ''' Private constructor, so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()

        End Sub
        ''' <summary>
        ''' Writes ProductConfig as XML to a fixed file name under Common.CommonApplicationPath; any
        ''' exception is logged with the file name, not rethrown.
        ''' </summary>
        Public Shared Sub Serialize()
            Dim fileName As String = String.Empty
            Try
                If ProductConfig IsNot Nothing Then
                    fileName = System.IO.Path.Combine(Common.CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")
                    ' Truncate empties an existing file before writing, while CreateNew makes a
                    ' missing one; either way the file ends up holding only the new XML.
                    Using stream As New FileStream(fileName, If(File.Exists(fileName), FileMode.Truncate, FileMode.CreateNew))
                        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Configuration))
                        serializer.Serialize(stream, ProductConfig)
                        stream.Close()
                    End Using
                End If
            Catch ex As Exception
                Dim ErrMessage As String = "Serializing configuration"
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationManager", "Serialize", ErrMessage, fileName, ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Reloads ProductConfig from the same file Serialize writes; exceptions are logged, not
        ''' rethrown.
        ''' </summary>
        Public Shared Sub Deserialize()
            Dim fileName As String = String.Empty
            Try
                ' Reset first, so a missing or unreadable file leaves a fresh Configuration whose
                ' CommonAppDataPath is Nothing.
                ProductConfig = New Configuration()
                fileName = System.IO.Path.Combine(Common.CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")
                If File.Exists(fileName) Then
                    Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                        Dim serializer As XmlSerializer = Nothing
                        Try
                            serializer = New XmlSerializer(GetType(Configuration))
                            ' ProductConfig is assigned only if deserialization succeeds;
                            ' otherwise the reset instance stays.
                            ProductConfig = DirectCast(serializer.Deserialize(stream), Configuration)
                            stream.Close()
                        Catch ex As Exception
                            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationManager", "Deserialize", fileName, ex.Message)
                        End Try
                    End Using
                End If
            Catch ex As Exception
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationManager", "Deserialize", fileName, ex.Message)
            End Try
        End Sub

    End Class
End Class
