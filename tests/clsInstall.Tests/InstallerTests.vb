' Each test runs installutil on the built clsInstall.dll, as a user does, and reads the
' applicationHost.config that the IIS stand-in writes beside it.
Public Class InstallerTests
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly configPath As String = Path.Combine(folder, "applicationHost.config")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with no config file;
    ''' File.Delete does not throw when the file is absent.
    ''' </summary>
    Public Sub New()
        File.Delete(configPath)
    End Sub

    ' Returns what installutil writes to stderr: Mono's installutil reports an installer's
    ' exception there and still exits with 0.
    Private Function RunInstallUtil() As String
        Dim start As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe clsInstall.dll") With
            {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardError = True}
        Using installUtil As Process = Process.Start(start)
            ' ReadToEnd returns only once installutil closes stderr, so the whole report is
            ' captured before the process is disposed.
            Return installUtil.StandardError.ReadToEnd()
        End Using
    End Function

    Private Function Pools() As IEnumerable(Of XElement)
        Return XDocument.Load(configPath).Descendants("applicationPools").Elements("add")
    End Function

    Private Function XipMaps() As IEnumerable(Of XElement)
        ' Only mime maps under the Default Web Site location count, so a .xip entry written for
        ' any other site leaves this empty.
        Return XDocument.Load(configPath).Descendants("location").Where(Function(l) l.@path = "Default Web Site").
            Descendants("mimeMap").Where(Function(m) m.@fileExtension = ".xip")
    End Function

    <Fact>
    Public Sub InstallCreatesBothPools()
        RunInstallUtil()
        ' Sequence equality is checked in order, so ISWebRouter must be added before garvoVo;
        ' XAttribute writes Booleans as lowercase "true" and "false".
        Assert.Equal({"ISWebRouter false", "garvoVo true"}, Pools().Select(Function(p) p.@name & " " & p.@enable32BitAppOnWin64))
        ' The enum value is stored through its name, so LocalSystem appears as the text
        ' "LocalSystem", not 0.
        Assert.All(Pools(), Sub(p) Assert.Equal("false LocalSystem", p.<failure>.@rapidFailProtection & " " & p.<processModel>.@identityType))
    End Sub

    <Fact>
    Public Sub CommitMapsXipForDefaultWebSite()
        RunInstallUtil()
        Assert.Equal("application/x-zip-compressed", XipMaps().Single().@mimeType)
    End Sub

    <Fact>
    Public Sub CommitDeletesServiceScript()
        ' An empty stderr means no installer threw during install or commit.
        Assert.Equal("", RunInstallUtil())
        ' Any file name ending in strisserv.bat left in the output folder fails this test.
        Assert.Empty(Directory.GetFiles(folder, "*strisserv.bat"))
    End Sub

    <Fact>
    Public Sub RerunAddsMissingPoolAndNothingTwice()
        Dim existing = <configuration>
                           <system.applicationHost><applicationPools><add name="ISWebRouter"/></applicationPools></system.applicationHost>
                           <location path="Default Web Site"><system.webServer><staticContent>
                               <mimeMap fileExtension=".xip" mimeType="application/x-zip-compressed"/>
                           </staticContent></system.webServer></location>
                       </configuration>
        existing.Save(configPath)
        Assert.Equal("", RunInstallUtil())
        ' The existing ISWebRouter pool stays first and only garvoVo is appended after it.
        Assert.Equal({"ISWebRouter", "garvoVo"}, Pools().Select(Function(p) p.@name))
        Assert.Single(XipMaps())
    End Sub
End Class
