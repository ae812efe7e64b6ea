' Stands in for the vendor's update server, which can't be had here.
' UpdateServer.exe FOLDER [PORT] answers GET /ai2024/idea2024.dezip with the files of FOLDER,
' zipped and encrypted as Module1.SAVEFILE_DECRYPT reads them, made anew at each request.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Threading

Public Module UpdateServer
    Sub Main(args As String())
        Dim url As String = "http://127.0.0.1:" & If(args.Length > 1, args(1), "8080") & "/"
        Serve(args(0), url)
        Console.WriteLine(url)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Serve(folder As String, url As String) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim worker As New Thread(Sub() Answer(listener, folder)) With {.IsBackground = True}
        worker.Start()
        Return listener
    End Function

    Private Sub Answer(listener As HttpListener, folder As String)
        Try
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Dim body As Byte() = {}
                If context.Request.HttpMethod = "GET" AndAlso context.Request.Url.AbsolutePath = "/ai2024/idea2024.dezip" Then
                    body = MakePackage(folder)
                Else
                    context.Response.StatusCode = 404
                End If
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Loop
        Catch ex As Exception When Not listener.IsListening
        End Try
    End Sub

    Public Function MakePackage(folder As String) As Byte()
        Using zipped As New MemoryStream()
            Using zip As New ZipArchive(zipped, ZipArchiveMode.Create, True)
                For Each file As String In Directory.GetFiles(folder)
                    zip.CreateEntryFromFile(file, Path.GetFileName(file))
                Next
            End Using
            Return Encrypt(zipped.ToArray())
        End Using
    End Function

    Public Function Encrypt(data As Byte()) As Byte()
        Dim deriveBytes As New Rfc2898DeriveBytes("DECRYPT_PASSWORD_PLACEHOLDER", Text.Encoding.UTF8.GetBytes("DECRYPT_SALT_PLACEHOLDER"), 999)
        Using aes As New AesManaged() With {.Mode = CipherMode.CBC, .Padding = PaddingMode.PKCS7, .KeySize = 256}
            Using encryptor As ICryptoTransform = aes.CreateEncryptor(deriveBytes.GetBytes(32), deriveBytes.GetBytes(16))
                Return encryptor.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Using
    End Function
End Module
