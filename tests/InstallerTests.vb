''' <summary>
''' The custom actions as the install host calls them: a Context with the parameters, Install, then Commit.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly startFolder As String = Environment.CurrentDirectory

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = startFolder
    End Sub

    Private Function WebConfig(ByVal compilation As String) As String
        Dim config As String = Path.Combine(Directory.CreateDirectory(Path.Combine(folder, "html")).FullName, "web.config")
        File.WriteAllText(config, "<configuration><system.web>" & compilation & "</system.web></configuration>")
        Return config
    End Function

    <Fact>
    Public Sub AspNetSetupSetsOneTemporaryFilesFolder()
        Dim config As String = WebConfig("<compilation debug=""false"" />")
        For run As Integer = 1 To 2
            ' Setup saves html\web.config, a path that Mono reads as a folder only under MONO_IOMAP, as the README runs it.
            Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallHost.exe") & """ """ &
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SetupASPNET.dll") & """ ""/INSTALLPATH=" & folder & """") With {.UseShellExecute = False, .RedirectStandardError = True}
            start.EnvironmentVariables("MONO_IOMAP") = "all"
            Using host As Process = Process.Start(start)
                Assert.Equal("", host.StandardError.ReadToEnd())
                host.WaitForExit()
                Assert.Equal(0, host.ExitCode)
            End Using
        Next
        Dim doc As New XmlDocument()
        doc.Load(config)
        Dim attributes As XmlAttributeCollection = doc.SelectSingleNode("configuration/system.web/compilation").Attributes
        Assert.Equal({"debug", "tempDirectory"}, attributes.Cast(Of XmlAttribute).Select(Function(a) a.Name))
        Assert.Equal(Path.Combine(folder, "Temporary ASP.NET Files"), attributes("tempDirectory").Value)
    End Sub

    <Fact>
    Public Sub AspNetSetupFailsWithoutInstallPathOrCompilationElement()
        WebConfig("<pages />")
        Assert.Throws(Of InstallException)(Sub() InstallHost.Run(New Setup_ASPNET.Setup_ASPNET(), {}))
        Assert.Throws(Of InstallException)(Sub() InstallHost.Run(New Setup_ASPNET.Setup_ASPNET(), {"/INSTALLPATH=" & folder}))
    End Sub

    ''' <summary>
    ''' Setup_Hosts reads drivers\etc\hosts from the working folder, which Mono takes as one file name.
    ''' </summary>
    Private Function Hosts(ByVal content As String, ByVal ParamArray args() As String) As String
        Dim file As String = Path.Combine(folder, "drivers\etc\hosts")
        If content IsNot Nothing Then IO.File.WriteAllText(file, content)
        Environment.CurrentDirectory = folder
        InstallHost.Run(New Setup_Hosts.Setup_Hosts(), args)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    <Fact>
    Public Sub HostsSetupAppendsTheAlias()
        Assert.Equal("127.0.0.1 localhost" & vbLf & "127.0.0.1" & vbTab & "kiwi.syslog.web.access" & Environment.NewLine,
                     Hosts("127.0.0.1 localhost" & vbLf, "/syslogwebhosts=Yes"))
        ' A last line without a line break stays a line of its own.
        Assert.Equal("127.0.0.1 localhost" & Environment.NewLine & "127.0.0.1" & vbTab & "kiwi.syslog.web.access" & Environment.NewLine,
                     Hosts("127.0.0.1 localhost", "/syslogwebhosts=yes"))
    End Sub

    <Fact>
    Public Sub HostsSetupLeavesTheFileAloneUnlessAsked()
        Dim present As String = "127.0.0.1 localhost" & vbLf & "  127.0.0.1 KIWI.syslog.web.access" & vbLf
        Assert.Equal(present, Hosts(present, "/syslogwebhosts=yes"))
        Assert.Equal("127.0.0.1 localhost" & vbLf, Hosts("127.0.0.1 localhost" & vbLf, "/syslogwebhosts=no"))
        Assert.Equal("127.0.0.1 localhost" & vbLf, Hosts("127.0.0.1 localhost" & vbLf))
        File.Delete(Path.Combine(folder, "drivers\etc\hosts"))
        Assert.Null(Hosts(Nothing, "/syslogwebhosts=yes"))
    End Sub

    <Fact>
    Public Sub HostsSetupAppendsBehindACommentedAliasAndClearsReadOnly()
        Dim commented As String = "# 127.0.0.1 kiwi.syslog.web.access" & vbLf
        File.WriteAllText(Path.Combine(folder, "drivers\etc\hosts"), commented)
        File.SetAttributes(Path.Combine(folder, "drivers\etc\hosts"), FileAttributes.ReadOnly)
        Assert.EndsWith(vbLf & "127.0.0.1" & vbTab & "kiwi.syslog.web.access" & Environment.NewLine, Hosts(Nothing, "/syslogwebhosts=yes"))
        Assert.False(File.GetAttributes(Path.Combine(folder, "drivers\etc\hosts")).HasFlag(FileAttributes.ReadOnly))
    End Sub

    Private Shared Function AdminRow(ByVal db As Databases) As Object()
        Dim row(1) As Object
        Using conn As New SqliteConnection("Data Source=" & db.SystemDb)
            conn.Open()
            Using reader As SqliteDataReader = New SqliteCommand("SELECT Name, Password FROM [User] WHERE UID=1", conn).ExecuteReader()
                reader.Read()
                reader.GetValues(row)
            End Using
        End Using
        Return row
    End Function

    <Fact>
    Public Sub DatabaseSetupStoresTheAdministratorWithTheHexHash()
        Dim db As New Databases()
        InstallHost.Run(New Setup_SQLCEDB.Setup_SQLCEDB(), {"/DBPath=" & db.Folder & "/", "/AdminLogin=root", "/AdminPassword=secret"})
        Assert.Equal({"root", "E5E9FA1BA31ECD1AE84F75CAAA474F3A663F05F4"}, AdminRow(db))
        InstallHost.Run(New Setup_SQLCEDB.Setup_SQLCEDB(), {"/DBPath=" & db.Folder & "/", "/AdminLogin=admin"})
        Assert.Equal({"admin", ""}, AdminRow(db))
    End Sub

    <Fact>
    Public Sub DatabaseSetupFailsWithoutTheDatabase()
        Dim ex As InstallException = Assert.Throws(Of InstallException)(
            Sub() InstallHost.Run(New Setup_SQLCEDB.Setup_SQLCEDB(), {"/DBPath=" & folder & "/", "/AdminLogin=root"}))
        Assert.StartsWith("The Event Monitor login username and password could not be written to the database.", ex.Message)
    End Sub

    <Fact>
    Public Sub ProgressDialogShowsWhatIsSet()
        Using dialog As New Setup_Services.ServiceStartProgress()
            dialog.Show()
            Dim label As Control = dialog.Controls("lblMain")
            Dim bar As ProgressBar = CType(dialog.Controls("pbarMain"), ProgressBar)
            Assert.Equal("Starting Web Server... Please Wait...", label.Text)
            Assert.Equal({0, 100}, {bar.Minimum, bar.Maximum})
            dialog.setPbar(60)
            dialog.setLabel("Web Server started.")
            Assert.Equal(60, bar.Value)
            Assert.Equal("Web Server started.", label.Text)
        End Using
    End Sub
End Class
