Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO

''' <summary>
''' RunInstaller(True) is what lets the install tool find and run this class as a custom action.
''' </summary>
<RunInstaller(True)> Public Class Setup_Hosts
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Any exception is rethrown as InstallException with its message appended, which stops the
    ''' installation.
    ''' </summary>
    Public Overrides Sub Install(ByVal savedState As System.Collections.IDictionary)

        Try

            ' A missing parameter gives Nothing and is handled like any value other than "yes":
            ' nothing is written.
            Dim syslogwebhosts As String = Context.Parameters("syslogwebhosts")

            If Not (syslogwebhosts Is Nothing) Then
                ' The comparison ignores case, so "YES" or "Yes" also adds the entry.
                If syslogwebhosts.ToLower = "yes" Then

                    'Retrieves the hosts file to the system32\drivers\etc directory.
                    'Will add the entry "kiwi.syslog.web.access" if not present and if
                    'the file exists.

                    Dim hostsfile As String
                    Dim systemPath As String
                    Dim line As String
                    ' True means the alias is already present, so the file is left unchanged.
                    Dim entryFound As Boolean
                    Dim fileDoesntExist As Boolean

                    'Path for the Windows system32 path (C:\Windows\System32).
                    systemPath = System.Environment.GetFolderPath(Environment.SpecialFolder.System)

                    'Path for the Windows hosts file.
                    hostsfile = Path.Combine(systemPath, "drivers\etc\hosts")

                    entryFound = False
                    fileDoesntExist = False

                    If Not File.Exists(hostsfile) Then

                        'If the hosts file doesn't exist then set the file doesn't exist flag.
                        fileDoesntExist = True

                    Else

                        Dim objReader As System.IO.StreamReader = New System.IO.StreamReader(hostsfile)

                        'Read the entire hosts file line by line.                     
                        While objReader.EndOfStream = False

                            ' Lines starting with "#" after leading spaces are skipped, so a
                            ' commented-out alias still leads to a new entry.
                            line = objReader.ReadLine()

                            'Is the line commented?
                            If Not (line.Trim.StartsWith("#")) Then

                                'Is the access entry there (already)?
                                If line.ToLower.Contains("kiwi.syslog.web.access") Then
                                    entryFound = True
                                    Exit While
                                End If

                            End If

                        End While

                        ' The reader is closed before the same file is opened for append.
                        objReader.Close()

                    End If

                    'Has the access entry been found or the file doesn't exist?
                    If entryFound = False And fileDoesntExist = False Then

                        'If the file is read only remove the read only flag so that the file can be written to.
                        If (File.GetAttributes(hostsfile) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                            ' Clearing read-only lets the StreamWriter open the file for writing.
                            File.SetAttributes(hostsfile, FileAttributes.Normal)
                        End If

                        'Does the last line end with a line break?
                        Dim hostsText As String = File.ReadAllText(hostsfile)

                        'Create the writer object.
                        Dim objWriter As System.IO.StreamWriter = New System.IO.StreamWriter(hostsfile, True)

                        'If not, end it before the access entry.
                        If hostsText.Length > 0 And Not hostsText.EndsWith(vbLf) Then objWriter.WriteLine()

                        'Add the access entry.
                        objWriter.WriteLine("127.0.0.1" & vbTab & "kiwi.syslog.web.access")

                        'Close the file.
                        objWriter.Close()

                    End If

                End If
            End If

            'Pass to the next install event.
            MyBase.Install(savedState)

        Catch ex As Exception

            'Install failed, so tell caller what happened.
            Throw New InstallException("Kiwi Syslog Web Access installer failed" & _
                                " to add hosts file entry 'kiwi.syslog.web.access'." & vbCrLf & vbCrLf & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Exceptions from the base step are dropped, so uninstall never fails here, and the hosts
    ''' entry is never removed.
    ''' </summary>
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)

        Try

            MyBase.Uninstall(savedState)

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)

        Try

            MyBase.Commit(savedState)

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)

        Try

            MyBase.Rollback(savedState)

        Catch ex As Exception

        End Try

    End Sub

End Class
