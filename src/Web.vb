''' <summary>
''' Downloads a URL to a file and blocks the caller, printing a dot to the console each second while
''' the transfer runs on a pool task.
''' </summary>
Public Class Web
    ''' <summary>
    ''' Returns False without downloading when the file exists, otherwise True. Blocks the caller
    ''' throughout. A failed download throws its exception.
    ''' </summary>
    Public Shared Function Download(url As String, destDir As String, destFileName As String) As Boolean
        ' With no name given, the text after the URL's last slash is used, so
        ' ".../files/model.zip" saves as "model.zip".
        If destFileName Is Nothing Then destFileName = url.Split("/"c).Last()
        System.IO.Directory.CreateDirectory(destDir)
        Dim destFilePath As String = System.IO.Path.Combine(destDir, destFileName)
        If System.IO.File.Exists(destFilePath) Then
            Console.WriteLine($"{destFilePath} already exists.")
            Return False
        End If
        Dim wC = New System.Net.WebClient()
        Console.WriteLine($"Downloading {destFilePath}")
        ' Running the download on a task lets this thread poll it and print progress dots.
        Dim tsk As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Run(Sub() wC.DownloadFile(url, destFilePath))
        While Not tsk.IsCompleted
            System.Threading.Thread.Sleep(1000)
            Console.Write(".")
        End While
        wC.Dispose()
        Console.WriteLine("")
        ' GetResult rethrows any exception from the download task after the polling loop ends.
        tsk.GetAwaiter().GetResult()
        Console.WriteLine($"Downloaded {destFilePath}")
        Return True
    End Function
End Class
