Imports System
Imports System.ComponentModel
Imports System.Collections
Imports System.Configuration.Install
Imports System.Data.SqlServerCe
Imports System.Security.Cryptography
Imports System.Text
<RunInstaller(True)> Public Class Setup_SQLCEDB
    Inherits System.Configuration.Install.Installer

    'Installer overrides -- Do not change; OK to add custom code after other calls.
    Public Overrides Sub Install(ByVal savedState As IDictionary)
		
        Try
            'Get commandline parameter values passed in from setup project.
            Dim mDBPath As String = Context.Parameters("DBPath")
            Dim mAdminLogin As String = Context.Parameters("AdminLogin")
            Dim mAdminPassword As String = Context.Parameters("AdminPassword")
            Dim hashedPassword As String

            'Do we need to hash a password value for the User table?
            If Not (mAdminPassword Is Nothing) Then
                Dim SHA1 As New SHA1CryptoServiceProvider
                Dim plainData() As Byte = (New UTF8Encoding).GetBytes(mAdminPassword)
                Dim hashData() As Byte = SHA1.ComputeHash(plainData)
                hashedPassword = ToHexString(hashData)
            Else
                hashedPassword = Nothing
            End If

            'Open connection to SQL CE DB and update Admin user name and password to DB Table
            Dim mConnectionString As String = "Data Source=" & mDBPath.Trim & "System.sdf; Max Database Size=4091; Persist Security Info=False;"
            Dim mAlterString As String = "UPDATE [User] SET Name = @Name, Password = @Password WHERE (UID = 1)"
            Using conn As New SqlCeConnection(mConnectionString)
                conn.Open()
                Dim command As SqlCeCommand
                command = New SqlCeCommand(mAlterString, conn)
                command.Parameters.AddWithValue("@Name", mAdminLogin)
                command.Parameters.AddWithValue("@Password", If(hashedPassword Is Nothing, "", hashedPassword))
                command.ExecuteNonQuery()
                command = Nothing
                conn.Close()
            End Using
			
            MyBase.Install(savedState)
			
        Catch ex As Exception
            Throw New System.Configuration.Install.InstallException("The Event Monitor login username and password could not be written to the database." & ControlChars.CrLf & ControlChars.CrLf & ex.Message)
        End Try
    End Sub
	
    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
		
        Try
            MyBase.Uninstall(savedState)
			
        Catch ex As Exception
            ' We don't want to halt all uninstallers in this case
        End Try
    End Sub
	
    Public Overrides Sub Commit(ByVal savedState As IDictionary)
		
        Try
            MyBase.Commit(savedState)
			
        Catch ex As Exception
            ' We don't want to halt all uninstallers in this case
        End Try
    End Sub
	
    Public Overrides Sub Rollback(ByVal savedState As IDictionary)
		
        Try
            MyBase.Rollback(savedState)
			
        Catch ex As Exception
            ' We don't want to halt all uninstallers in this case
        End Try
    End Sub
	
	Private Function ToHexString( ByVal bytes() As Byte ) As String
		Dim s As String = ""
		Dim i As Integer
		For i = 0 To bytes.Length - 1
			' Go through each byte of the array and append it to 's' in hex form.
			' "X2" tags on the proper leading zero
			s += bytes( i ).ToString( "X2" )
		Next
		Return s
	End Function
End Class
