Imports System.IO.Compression
Imports System.Threading

''' <summary>
''' The machine as the Windows installer and the stand-ins lay it out under Mono, fresh for each test: the data
''' folder, the program folder with 7za.exe, the Start menu, MicroStation's registry keys and workspace, and
''' the update server's stand-in serving what the test puts on it.
''' </summary>
Friend Module Machine
    Friend Const Data As String = "/usr/share/PelreRo Software"             ' CommonApplicationData is /usr/share
    Friend Const Program As String = "/PelreRo Software/Utilities Manager"  ' Program Files is ""
    Friend Const StartMenu As String = "/Programs/PelreRo Software"         ' so is CommonStartMenu
    Friend Const StartupShortcut As String = "/PelreRo Utilities Manager.lnk" ' and Startup
    Friend ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
    Friend ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "utilities-manager-tests")
    Friend ReadOnly Workspace As String = Path.Combine(Temp, "workspace")
    Private ReadOnly Served As String = Path.Combine(Temp, "served")
    ' tmpfs lists a folder newest first: keys made in reverse order are listed sorted, as Windows lists them
    Private ReadOnly Registry As String = "/dev/shm/utilities-manager-tests"
    Private ReadOnly Keys As String = Registry & "/LocalMachine/software/wow6432node/bentley"
    Private port As Integer
    Private server As Process

    ''' <summary>Lays out a fresh machine, with MicroStation V8 and SE or without them.</summary>
    Sub Fresh(Optional microstation As Boolean = True)
        If port = 0 Then
            ' before the program's first look at the registry or the network
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Registry)
            Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            free.Start()
            port = CType(free.LocalEndpoint, Net.IPEndPoint).Port
            free.Stop()
            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
        End If
        For Each folder In {Data, StartMenu, Workspace, Served, Keys}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        For Each folder In {Data, StartMenu, Program, Workspace & "/System/Macros", Workspace & "/System/Vba", Served}
            Directory.CreateDirectory(folder)
        Next
        File.Delete(StartupShortcut)
        File.Copy(Here & "7za.exe", Program & "/7za.exe", True)
        If microstation Then
            For Each values In Directory.GetFiles(Here & "microstation", "values.xml", SearchOption.AllDirectories).OrderByDescending(Function(f) f, StringComparer.Ordinal)
                Dim key As String = Registry & values.Substring(Here.Length + "microstation".Length)
                Directory.CreateDirectory(Path.GetDirectoryName(key))
                File.WriteAllText(key, File.ReadAllText(values).Replace("@WORKSPACE@", Workspace))
            Next
        End If
        If server Is Nothing OrElse server.HasExited Then StartServer()
    End Sub

    Private Sub StartServer()
        Dim limit As Date = Now.AddSeconds(60)
        Do
            server = Process.Start(New ProcessStartInfo("mono", $"""{Here}UpdateServer.exe"" ""{Served}"" {port}") With {.UseShellExecute = False})
            Do Until server.HasExited OrElse Now > limit
                Try
                    Using probe As New Net.WebClient With {.Proxy = New Net.WebProxy("127.0.0.1", port)}
                        probe.DownloadString("http://probe.example/")
                    End Using
                Catch ex As Net.WebException When TypeOf ex.Response Is Net.HttpWebResponse
                    ex.Response.Dispose() ' else its connection stays taken
                    Return ' it answers
                Catch ex As Net.WebException
                    Thread.Sleep(200)
                End Try
            Loop
            Assert.True(Now < limit, "the update server did not start")
            Thread.Sleep(1000) ' its port is still taken: try again
        Loop
    End Sub

    Sub StopServer()
        If server IsNot Nothing AndAlso Not server.HasExited Then server.Kill()
        server?.WaitForExit()
    End Sub

    ''' <summary>Writes the local status.csv.</summary>
    Sub Status(ParamArray lines() As String)
        File.WriteAllLines(Data & "/status.csv", lines)
    End Sub

    Function StatusNow() As String()
        Return File.ReadAllLines(Data & "/status.csv")
    End Function

    ''' <summary>Puts the update server's list of utilities on it.</summary>
    Sub ServeStatus(ParamArray lines() As String)
        Directory.CreateDirectory(Served & "/updates.example/devtools/update")
        File.WriteAllLines(Served & "/updates.example/devtools/update/status.csv", lines)
    End Sub

    ''' <summary>Puts a file on the downloads server and returns its path there.</summary>
    Function ServeDownload(name As String, source As String) As String
        Dim target As String = Served & "/downloads.example/devtools/downloads/" & name
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.Copy(source, target, True)
        Return target
    End Function

    ''' <summary>Makes a utility's zip in the temporary folder: a .exe entry is a program (this assembly), others a macro.</summary>
    Function Zip(name As String, ParamArray entries() As String) As String
        Dim target As String = Path.Combine(Temp, name & ".zip")
        File.Delete(target)
        Using archive As ZipArchive = ZipFile.Open(target, ZipArchiveMode.Create)
            For Each entry In entries
                If entry.EndsWith(".exe") Then
                    archive.CreateEntryFromFile(Utility.Self, entry)
                Else
                    Using w As New StreamWriter(archive.CreateEntry(entry).Open())
                        w.Write("macro")
                    End Using
                End If
            Next
        End Using
        Return target
    End Function

    ''' <summary>Installs a program as the manager would: this assembly as its exe, version 2.5.0.</summary>
    Function Install(name As String) As String
        Dim exe As String = Data & "/" & name & "/" & name & ".exe"
        Directory.CreateDirectory(Path.GetDirectoryName(exe))
        File.Copy(Utility.Self, exe)
        Return exe
    End Function
End Module

''' <summary>The tests share the one machine, one at a time; the update server stops after the last.</summary>
<CollectionDefinition("machine")>
Public Class MachineCollection
    Implements ICollectionFixture(Of ServerStop)
End Class

Public Class ServerStop
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Machine.StopServer()
    End Sub
End Class

''' <summary>
''' This assembly stands for an installed program or the manager's setup: started, it notes beside itself the
''' folder it runs in, and ends. Its product version is 2.5.0.
''' </summary>
Public Module Utility
    Friend ReadOnly Self As String = GetType(Utility).Assembly.Location

    Sub Main()
        File.WriteAllText(Reflection.Assembly.GetEntryAssembly().Location & ".ran", Environment.CurrentDirectory)
    End Sub
End Module
