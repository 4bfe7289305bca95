Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Xml

<RunInstaller(True)> Public Class Setup_ASPNET
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub Install(ByVal savedState As IDictionary)

        Try

            ' A temporary ASP.NET working directory is required
            ' This directory should be located in a writable location
            ' We therefore set it's location like so.
            ' Note (1): this still allows ASP.NET to run with very restricted permissions

            Dim installPath As String = Context.Parameters.Item("INSTALLPATH")
            ' A missing INSTALLPATH makes Trim throw, which is reported like any other failure
            ' here.
            Dim webConfig As String = Path.Combine(installPath.Trim, "html\web.config")
            ' The path is only written into the config; this code never creates the folder.
            Dim tempFiles As String = Path.Combine(installPath.Trim, "Temporary ASP.NET Files")

            Dim xmlDoc As System.Xml.XmlDocument = New XmlDocument ' Instantiate XML Document 
            ' Stops Load from fetching any external DTD or entity that the file references.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(webConfig) ' Load configuration file 

            ' Get the configuration -> system.web -> compilation node
            Dim compilationNode As XmlNode
            ' This is Nothing when the file has no compilation element; the Attributes call below
            ' then throws, and setup stops with the InstallException.
            compilationNode = xmlDoc.SelectSingleNode("configuration/system.web/compilation")

            ' Create the tempDirectory item / attribute
            Dim attrib As XmlAttribute
            ' Append replaces an existing tempDirectory attribute of the same name, so running
            ' setup again leaves a single value.
            attrib = xmlDoc.CreateAttribute("tempDirectory")
            attrib.Value = tempFiles

            ' Set the attribute to the node.
            compilationNode.Attributes.Append(attrib)

            ' Save XML back to the file
            xmlDoc.Save(webConfig)
            xmlDoc = Nothing ' Clear document object 

            MyBase.Install(savedState)

        Catch ex As Exception
            Throw New InstallException("Contoso Syslog Web Access installer failed to configure Temporary ASP.NET Files." & vbNewLine & vbNewLine & ex.Message)
        End Try
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        ' Any steps during the uninstall can
        ' go here. Often this method is left
        ' empty.
        Try
            ' Errors are swallowed so that uninstall always completes.
            MyBase.Uninstall(savedState)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Commit(ByVal savedState As IDictionary)
        ' The installation completed successfully.
        ' This method can be used to clean up
        ' any extra files on disk, for example.

        Try
            MyBase.Commit(savedState)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Rollback(ByVal savedState As IDictionary)
        ' The installation failed.
        ' Put clean up code here.
        Try
            MyBase.Rollback(savedState)
        Catch ex As Exception
        End Try
    End Sub


End Class
