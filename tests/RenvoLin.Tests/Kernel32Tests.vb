Imports System.Reflection

' Tests of the INI and processor helpers, through the kernel32 stand-in in stubs/kernel32.
Public Class Kernel32Tests

    <Fact>
    Public Sub IniFilesWriteAndReadBack()
        ' A unique file name keeps parallel or repeated runs apart.
        Dim ini = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".ini")
        Assert.True(INIWrite(ini, "Database", "Server", "db1"))
        Assert.True(INIWrite(ini, "Log", "Days", "45"))
        Assert.True(INIWrite(ini, "Database", "Port", "1433"))
        ' Section and key names match case-insensitively, so this overwrites the first Server
        ' value instead of adding a section.
        Assert.True(INIWrite(ini, "database", "server", "db2"))
        Assert.Equal("db2", INIRead(ini, "DATABASE", "Server", "none"))
        Assert.Equal("1433", INIRead(ini, "Database", "Port", "none"))
        Assert.Equal("45", INIRead(ini, "Log", "Days", "none"))
        Assert.Equal("none", INIRead(ini, "Log", "Missing", "none"))
        Assert.Equal("none", INIRead(ini & ".missing", "Log", "Days", "none"))
        ' Exactly two section headers, Database and Log, show the lower-case write reused the
        ' existing section.
        Assert.Equal(2, File.ReadAllLines(ini).Count(Function(l) l.StartsWith("[")))
        ' Writing into a directory that does not exist reports False instead of throwing.
        Assert.False(INIWrite(Path.Combine(ini & ".missing", "x.ini"), "a", "b", "c"))
    End Sub

    <Fact>
    Public Sub ProcessorArchitectureOfThisMachine()
        ' On x64 the result is Amd64; on any other architecture this test expects None.
        Dim expected = If(Runtime.InteropServices.RuntimeInformation.OSArchitecture = Runtime.InteropServices.Architecture.X64, ProcessorArchitecture.Amd64, ProcessorArchitecture.None)
        Assert.Equal(expected, GetProcessorArchitecture())
    End Sub

End Class
