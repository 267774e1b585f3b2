' Starts the stand-in of SQL Server (stubs/SqlServer) for the tests: a free loopback port, a fresh data folder
' and both schema scripts; the tests get ConnectString; the process ends with the test run.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>One SQL Server stand-in process shared by the tests of the "Database" collection.</summary>
Public Class SqlServerFixture
    Implements IDisposable

    Private mProcess As Process
    Private mstrDataFolder As String

    ''' <summary>Connection string of the running stand-in.</summary>
    Public ReadOnly Property ConnectString As String

    Public Sub New()
        Dim strRepo = FindRepoRoot()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim intPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        mstrDataFolder = Path.Combine(Path.GetTempPath(), "melnoro-sql-" & Guid.NewGuid().ToString("N"))
        Dim psi As New ProcessStartInfo("dotnet") With {
            .Arguments = $"run --project ""{Path.Combine(strRepo, "stubs", "SqlServer")}"" -c Release -- --port {intPort} --data ""{mstrDataFolder}""" &
                         $" --script ""{Path.Combine(strRepo, "src", "Database", "MelnoroCommon.sql")}""" &
                         $" --script ""{Path.Combine(strRepo, "stubs", "SqlServer", "DocumentSystem.sql")}""",
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .WorkingDirectory = strRepo}
        mProcess = Process.Start(psi)
        Dim sbErrors As New Text.StringBuilder
        AddHandler mProcess.ErrorDataReceived, Sub(s, e)
                                                   SyncLock sbErrors
                                                       If e.Data IsNot Nothing Then sbErrors.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        mProcess.BeginErrorReadLine()
        Dim tskReady = Threading.Tasks.Task.Run(Function()
                                                     Dim strLine = mProcess.StandardOutput.ReadLine()
                                                     While strLine IsNot Nothing AndAlso Not strLine.StartsWith("READY ")
                                                         strLine = mProcess.StandardOutput.ReadLine()
                                                     End While
                                                     Return strLine IsNot Nothing
                                                 End Function)
        If Not tskReady.Wait(TimeSpan.FromMinutes(5)) OrElse Not tskReady.Result Then
            Dispose()
            Throw New InvalidOperationException("The SQL Server stand-in did not start: " & sbErrors.ToString())
        End If
        ConnectString = $"Data Source=127.0.0.1,{intPort};Initial Catalog=Melnoro;User ID=sa;Password=test;"
    End Sub

    Private Shared Function FindRepoRoot() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(dir.FullName, "stubs", "SqlServer"))
            dir = dir.Parent
        End While
        If dir Is Nothing Then Throw New DirectoryNotFoundException("No folder above the tests holds stubs/SqlServer")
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
            If Directory.Exists(mstrDataFolder) Then Directory.Delete(mstrDataFolder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>Tests marked &lt;Collection("Database")&gt; share one stand-in.</summary>
<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
