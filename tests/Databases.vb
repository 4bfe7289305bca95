''' <summary>
''' Both databases made from the shipped scripts in a new folder, with an error log folder inside.
''' </summary>
Public Class Databases
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly SystemDb As String = Path.Combine(Folder, "System.sdf")
    Public ReadOnly EventDb As String = Path.Combine(Folder, "Events.sdf")
    Public ReadOnly LogFolder As String = Path.Combine(Folder, "logs")

    Public Sub New()
        Directory.CreateDirectory(LogFolder)
        Run(SystemDb, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db", "System.sql")))
        Run(EventDb, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db", "Events.sql")))
    End Sub

    Public Shared Sub Run(ByVal db As String, ByVal sql As String)
        Using conn As New SqliteConnection("Data Source=" & db)
            conn.Open()
            Using cmd As New SqliteCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Core() As app_Core
        Return New app_Core(EventDb, SystemDb, LogFolder)
    End Function
End Class
