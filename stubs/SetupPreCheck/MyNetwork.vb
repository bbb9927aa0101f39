' Stand-in for one member of Visual Basic's run-time on Mono: My.Computer.Network.DownloadFile
' with showUI:=True builds a progress dialog there that throws in its constructor. This shadows
' Network with a class whose DownloadFile does the same download without that dialog.
Namespace My

    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Network As New MonoNetwork
    End Class

    Friend Class MonoNetwork
        Public Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal overwrite As Boolean, ByVal onUserCancel As FileIO.UICancelOption)
            If Not overwrite AndAlso System.IO.File.Exists(destinationFileName) Then
                Throw New System.IO.IOException(destinationFileName + " already exists.")
            End If
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(address)
            request.Timeout = connectionTimeout
            If userName <> "" Then request.Credentials = New System.Net.NetworkCredential(userName, password)
            Using response As System.Net.WebResponse = request.GetResponse(), source As System.IO.Stream = response.GetResponseStream(), target As System.IO.Stream = System.IO.File.Create(destinationFileName)
                source.CopyTo(target)
            End Using
        End Sub
    End Class
End Namespace
