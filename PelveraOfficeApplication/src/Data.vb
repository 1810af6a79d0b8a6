Namespace Data

    ''' <summary>Writes an object of type T to an XML file and reads it back (XmlSerializer).</summary>
    Public NotInheritable Class XmlSerializationManager(Of T)
        ''' <summary>
        ''' The class has only shared members, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Sub Serialize(ByVal value As T, ByVal filePath As String)
            Dim serializer As New XmlSerializer(GetType(T))
            ' False truncates an existing file, so each call replaces the whole content, written
            ' as UTF-8.
            Using writer As New StreamWriter(filePath, False, System.Text.Encoding.UTF8)
                serializer.Serialize(writer, value)
            End Using
        End Sub

        Public Shared Function Deserialize(ByVal filePath As String) As T
            Dim serializer As New XmlSerializer(GetType(T))
            ' The reader detects the encoding, so the UTF-8 files written by Serialize read back
            ' unchanged.
            Using reader As New StreamReader(filePath)
                Return CType(serializer.Deserialize(reader), T)
            End Using
        End Function
    End Class

End Namespace
