''' <summary>
''' Returns the last-write date of this assembly's file as year.month.day, or an empty string when
''' that fails.
''' </summary>
Public Module LibVersion

    Function GetLibraryVersion() As String
        Try
            Dim AssemblyFile As String = Reflection.Assembly.GetExecutingAssembly().Location
            Dim Info As New IO.FileInfo(AssemblyFile)
            Return Info.LastWriteTime.ToString("yyyy.MM.dd")
        Catch
            Return ""
        End Try
    End Function

End Module
