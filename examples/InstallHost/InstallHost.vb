' Stand-in for Windows' installer, which creates the custom actions of an install and calls them; Mono's
' installutil gives them no parameters. Usage: mono InstallHost.exe <installer assembly> /KEY=value ...
Public Module InstallHost

    Public Function Main(ByVal args() As String) As Integer
        For Each t As Type In Reflection.Assembly.LoadFrom(args(0)).GetTypes()
            Dim attr As RunInstallerAttribute = CType(Attribute.GetCustomAttribute(t, GetType(RunInstallerAttribute)), RunInstallerAttribute)
            If attr Is Nothing OrElse Not attr.RunInstaller OrElse Not GetType(Installer).IsAssignableFrom(t) Then Continue For
            Try
                Run(CType(Activator.CreateInstance(t), Installer), args.Skip(1))
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Return 1
            End Try
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Gives the installer a Context holding each "/KEY=value" argument, then calls Install and Commit
    ''' with one state; when Install throws, it calls Rollback and throws on.
    ''' </summary>
    Public Sub Run(ByVal custom As Installer, ByVal args As IEnumerable(Of String))
        custom.Context = New InstallContext()
        For Each arg As String In args
            Dim pair() As String = arg.TrimStart("/"c).Split({"="c}, 2)
            custom.Context.Parameters(pair(0)) = If(pair.Length = 2, pair(1), "")
        Next
        Dim state As New Hashtable()
        Try
            custom.Install(state)
        Catch
            custom.Rollback(state)
            Throw
        End Try
        custom.Commit(state)
    End Sub

End Module
