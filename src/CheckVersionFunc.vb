Public Class CheckVersionFunc

    ''' <summary>
    ''' paths\VersionXML holds the installed Version and the Url of the update server's version file.
    ''' When the server's Version is higher, the user is asked, and OK starts paths &amp; UpdateEXE.
    ''' A missing or unreadable file, or a server that does not answer, shows nothing.
    ''' </summary>
    Public Shared Sub CheckVersionForUpdate(ByVal paths As String, ByVal VersionXML As String, ByVal UpdateEXE As String, _
                                            ByVal updateButtonName As String, ByVal updateMSG As String)

        Try
            Dim localXML As XDocument = XDocument.Load(IO.Path.Combine(paths, VersionXML))
            Dim serverXML As XDocument = XDocument.Load(localXML.Root.Element("Url").Value)

            If New Version(serverXML.Root.Element("Version").Value) > New Version(localXML.Root.Element("Version").Value) Then
                If MessageBox.Show(updateMSG, updateButtonName, MessageBoxButtons.OKCancel) = DialogResult.OK Then
                    Process.Start(paths & UpdateEXE)
                End If
            End If
        Catch ex As System.Exception

        End Try

    End Sub

End Class
