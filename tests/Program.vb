' Runs the built program as its caller does: the input file in a fresh temp folder, the
' mapping file in a fresh local application data folder, then the file read back.
Public Module Program
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))

    ' Returns what the program leaves in LDAPAddress.txt, or Nothing when it leaves no file.
    Public Function Run(input As String, Optional withMapping As Boolean = False) As String
        Dim temp = Directory.CreateTempSubdirectory().FullName
        Dim data = Directory.CreateDirectory(Path.Combine(temp, "data")).FullName
        If withMapping Then File.Copy(Path.Combine(Root, "src", "LDAPAddresses.xml"), Path.Combine(data, "LDAPAddresses.xml"))
        Dim addressFile = Path.Combine(temp, "LDAPAddress.txt")
        If input IsNot Nothing Then File.WriteAllText(addressFile, input)
        Dim start As New ProcessStartInfo("mono", Path.Combine(Root, "src", "bin", "Debug", "net48", "Project1.exe"))
        start.Environment("TMPDIR") = temp
        start.Environment("XDG_DATA_HOME") = data
        start.Environment("MONO_IOMAP") = "all"
        Using program = Process.Start(start)
            Assert.True(program.WaitForExit(60000))
        End Using
        Return If(File.Exists(addressFile), File.ReadAllText(addressFile), Nothing)
    End Function
End Module
