' Starts the stand-in of SQL Server (stubs/SqlServer) for the tests: a free loopback port, a fresh data folder
' and both schema scripts; the tests get ConnectString; the process ends with the test run.

''' <summary>One SQL Server stand-in process shared by the tests of the "Database" collection.</summary>
Public Class SqlServerFixture
    Implements IDisposable

    Private mProcess As Process
    Private mstrDataFolder As String

    ''' <summary>Connection string of the running stand-in.</summary>
    Public ReadOnly Property ConnectString As String

    Public Sub New()
        Dim strRepo = FindRepoRoot()
        Dim sbOutput As New Text.StringBuilder
        ' A second try covers a build of the stand-in that collided with another build of it.
        For intTry = 1 To 2
            Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            listener.Start()
            Dim intPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
            listener.Stop()
            mstrDataFolder = IO.Path.Combine(IO.Path.GetTempPath(), "melnoro-sql-" & Guid.NewGuid().ToString("N"))
            If StartServer(strRepo, intPort, sbOutput) Then
                ConnectString = $"Data Source=127.0.0.1,{intPort};Initial Catalog=Melnoro;User ID=sa;Password=test;"
                Return
            End If
            Dispose()
        Next
        Throw New InvalidOperationException("The SQL Server stand-in did not start:" & vbLf & sbOutput.ToString())
    End Sub

    ''' <summary>Builds and starts the stand-in; True once it prints its READY line.</summary>
    Private Function StartServer(strRepo As String, intPort As Integer, sbOutput As Text.StringBuilder) As Boolean
        Dim psi As New ProcessStartInfo("dotnet") With {
            .Arguments = $"run --project ""{IO.Path.Combine(strRepo, "stubs", "SqlServer")}"" -c Release -- --port {intPort} --data ""{mstrDataFolder}""" &
                         $" --script ""{IO.Path.Combine(strRepo, "src", "Database", "MelnoroCommon.sql")}""" &
                         $" --script ""{IO.Path.Combine(strRepo, "stubs", "SqlServer", "DocumentSystem.sql")}""",
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .WorkingDirectory = strRepo}
        Dim prc = Process.Start(psi)
        mProcess = prc
        AddHandler prc.ErrorDataReceived, Sub(s, e)
                                              SyncLock sbOutput
                                                  If e.Data IsNot Nothing Then sbOutput.AppendLine(e.Data)
                                              End SyncLock
                                          End Sub
        prc.BeginErrorReadLine()
        Dim tskReady = Threading.Tasks.Task.Run(Function()
                                                     Dim strLine = prc.StandardOutput.ReadLine()
                                                     While strLine IsNot Nothing AndAlso Not strLine.StartsWith("READY ")
                                                         SyncLock sbOutput
                                                             sbOutput.AppendLine(strLine)
                                                         End SyncLock
                                                         strLine = prc.StandardOutput.ReadLine()
                                                     End While
                                                     Return strLine IsNot Nothing
                                                 End Function)
        Return tskReady.Wait(TimeSpan.FromMinutes(5)) AndAlso tskReady.Result
    End Function

    Private Shared Function FindRepoRoot() As String
        Dim dir = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not IO.Directory.Exists(IO.Path.Combine(dir.FullName, "stubs", "SqlServer"))
            dir = dir.Parent
        End While
        If dir Is Nothing Then Throw New IO.DirectoryNotFoundException("No folder above the tests holds stubs/SqlServer")
        Return dir.FullName
    End Function

    ''' <summary>Ends the stand-in (closing its input stops it; killed if it lingers) and removes its data.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If mProcess IsNot Nothing Then
            Try
                mProcess.StandardInput.Close()
                If Not mProcess.WaitForExit(10000) Then mProcess.Kill()
            Catch ex As Exception
            End Try
            mProcess.Dispose()
            mProcess = Nothing
        End If
        Try
            If IO.Directory.Exists(mstrDataFolder) Then IO.Directory.Delete(mstrDataFolder, True)
        Catch ex As IO.IOException
        End Try
    End Sub
End Class

''' <summary>Tests marked &lt;Collection("Database")&gt; share one stand-in.</summary>
<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
