Imports System.IO

''' <summary>
''' Each test gets its own journal folder (STUB_JOURNAL_DIR), read back per device.
''' </summary>
Friend Module Journal

    Function NovaPasta() As String
        Dim pasta As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "journal", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(pasta)
        ' Sets the variable for the whole process, so the folder created here receives the output
        ' of the stub devices.
        Environment.SetEnvironmentVariable("STUB_JOURNAL_DIR", pasta)
        Return pasta
    End Function

    Function Linhas(pasta As String, dispositivo As String) As String()
        Dim arquivo As String = Path.Combine(pasta, dispositivo & ".log")
        ' A missing log gives an empty array instead of an error, so the assertions report the
        ' absent text.
        Return If(File.Exists(arquivo), File.ReadAllLines(arquivo), New String() {})
    End Function

    Function Texto(pasta As String, dispositivo As String) As String
        ' Joining with LF lets Contains match text on any line.
        Return String.Join(vbLf, Linhas(pasta, dispositivo))
    End Function

End Module
