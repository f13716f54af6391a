Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' The built SQL Server stand-in (stubs/SqlServer) on a free port, shared by the database tests and
''' stopped at the end.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly Server As String
    Private ReadOnly Stand As Process

    Public Sub New()
        Dim root = AppContext.BaseDirectory
        ' Walks up from the test output folder to the one holding RenvoLin.slnx; trimming the
        ' trailing slash matters, since GetDirectoryName("/r/bin/") returns "/r/bin" and the loop
        ' would never move up.
        Do Until File.Exists(Path.Combine(root, "RenvoLin.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        ' Set before Process.Start so the started server inherits it.
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(root, "stubs", "SqlServer", "ntlm_user"))
        ' Port 0 lets the OS pick a free port, which is read and then released so the server can
        ' bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim dll = Directory.GetFiles(Path.Combine(root, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories).First
        ' The dll path is quoted so that spaces survive, and output is redirected so the next line
        ' can read it.
        Stand = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, so no test connects before that.
        Stand.StandardOutput.ReadLine()
        ' SqlClient reads "host,port" as a TCP port.
        Server = "127.0.0.1," & port
    End Sub

    ''' <summary>
    ''' Runs statements on a catalog through SqlClient, as the tests put their rows in.
    ''' </summary>
    Public Sub Run(catalog As String, ParamArray statements() As String)
        Using cn As New SqlConnection(GetCnString(Server, catalog))
            cn.Open()
            ' Statements run in order on one connection, and the first failure stops the rest.
            For Each statement In statements
                Using cmd As New SqlCommand(statement, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Function Scalar(catalog As String, sql As String) As Object
        Using cn As New SqlConnection(GetCnString(Server, catalog)), cmd As New SqlCommand(sql, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs the action, closing each message box it opens; returns their texts.
    ''' </summary>
    Public Shared Function MessageBoxes(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                ' ToList copies the list because Close removes forms from OpenForms while looping.
                For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
                    ' The box text is only in a non-public field, so it is read through
                    ' reflection.
                    texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    box.Close()
                Next
            End Sub
        timer.Start()
        action()
        ' Boxes opened after the action returns are not closed.
        timer.Stop()
        Return texts
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Stand.Kill()
    End Sub

End Class

''' <summary>
''' Tests marked with this collection share one fixture, which is disposed after they all finish.
''' </summary>
<CollectionDefinition("SqlServer")>
Public Class SqlServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
