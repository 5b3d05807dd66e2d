' Copies example/ to a temporary folder, serves it with start.sh on a free loopback port and ends the servers afterwards.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets a fresh folder. The GUID in N format gives 32 hex digits, so the folder
    ''' never collides with an earlier run, and File.Copy below needs no overwrite.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "gallery-site-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Client As New HttpClient
    Private ReadOnly Server As Process
    Private ReadOnly Log As New Text.StringBuilder

    Public Sub New()
        Dim root = AppContext.BaseDirectory
        ' Walks up from the test binaries to the first folder holding start.sh. TrimEnd is needed
        ' because BaseDirectory ends in a slash, and for such a path GetDirectoryName would return
        ' the same folder.
        Do Until File.Exists(Path.Combine(root, "start.sh"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        For Each f In Directory.GetFiles(Path.Combine(root, "example"), "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(Folder, Path.GetRelativePath(Path.Combine(root, "example"), f))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        ' Binding port 0 lets the system choose a free port, which is read and then released so
        ' start.sh can bind it.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        ' The trailing slash lets relative paths such as photos/ resolve under the server root.
        Client.BaseAddress = New Uri("http://127.0.0.1:" & port & "/")
        Dim info As New ProcessStartInfo("bash") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        info.ArgumentList.Add(Path.Combine(root, "start.sh"))
        info.ArgumentList.Add(CStr(port))
        info.ArgumentList.Add(Folder)
        Server = Process.Start(info)
        ' Handlers are attached before reading starts; the collected lines go into the exception
        ' messages below.
        AddHandler Server.OutputDataReceived, AddressOf Append
        AddHandler Server.ErrorDataReceived, AddressOf Append
        Server.BeginOutputReadLine()
        Server.BeginErrorReadLine()
        Dim deadline = DateTime.Now.AddSeconds(120)
        ' Polls photos/ every half second for up to 120 s. A refused connection surfaces from
        ' .Result as an AggregateException and only means the site is not ready yet, while an
        ' ended script fails at once with its output.
        Do
            If Server.HasExited Then Throw New Exception("start.sh ended: " & Log.ToString())
            Try
                If Client.GetAsync("photos/").Result.IsSuccessStatusCode Then Exit Do
            Catch ex As AggregateException
            End Try
            If DateTime.Now > deadline Then Throw New TimeoutException("the site did not answer: " & Log.ToString())
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Private Sub Append(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        ' Output and error lines arrive on separate threads, so Log is locked.
        SyncLock Log
            Log.AppendLine(e.Data)
        End SyncLock
    End Sub

    Public Function GetText(ByVal url As String) As String
        ' GetStringAsync throws for a non-success status, so callers get text only from pages that
        ' answered successfully.
        Return Client.GetStringAsync(url).Result
    End Function

    ' Posts the Gallery's hidden fields as its setPage script does.
    Public Function PostPage(ByVal url As String, ByVal page As Integer, ByVal subdir As String) As HttpResponseMessage
        Dim fields As New Dictionary(Of String, String) From {{"Gallery1_CurrentPage", CStr(page)}, {"Gallery1_Subdir", subdir}}
        ' The response is returned without a status check, so tests can assert refusals
        ' themselves.
        Return Client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
    End Function

    Public Sub WritePage(ByVal name As String, ByVal attributes As String)
        ' Inserts the attributes just after Rows="2" in a copy of photos/Default.aspx; for
        ' example, ThumbWidth="200" yields Rows="2" ThumbWidth="200". The name is relative to
        ' Folder, so the page can sit at the root or in photos/.
        File.WriteAllText(Path.Combine(Folder, name), File.ReadAllText(Path.Combine(Folder, "photos", "Default.aspx")).Replace("Rows=""2""", "Rows=""2"" " & attributes))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM to the bash process, then waits up to 10 s before deleting the copied
        ' site.
        Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
        Server.WaitForExit(10000)
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' Every test class marked Collection("site") shares one Site, which is created once and disposed
''' after the last of them. xunit runs a collection's tests one at a time, and the shared folder and
''' carried-over language rely on that.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
