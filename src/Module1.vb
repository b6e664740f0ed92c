Imports System.IO
Imports System.Net

''' <summary>
''' Runs once as a console updater: it stops the running client, checks that the server answers a
''' ping, compares version text and file size with the server, downloads on any difference, then
''' launches the local executable.
''' </summary>
Module Module1

    Sub Main()
        Dim web As String = "patch-server.example"
        Dim website As String = "https://" + web + "/bbsv2/patch/"
        Dim patcher As String = "https://" + web + "/bbsv2/patch/"
        Dim file_utama As String = "BBSOxygen.exe"
        Dim file_program As String = "BBS"
        Dim wc As New WebClient()
        ' TLS 1.2 is set before the first HTTPS request, so the downloads below negotiate it.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Console.Title = "BBS V2 - Update Program V2.3"

        ' Only the first process found under this name is killed, even if several are running.
        Dim isRunning As Boolean = Process.GetProcessesByName(file_program).Count > 0
        If isRunning = True Then
            Console.WriteLine("Close Down Existing Process")
            Process.GetProcessesByName(file_program)(0).Kill()
        Else
        End If

        Try
            ' A failed ping or a ping exception both jump to Goout, which skips the update but
            ' still starts an existing local executable.
            If My.Computer.Network.Ping(web) = True Then

            Else
                Console.WriteLine("No Internet Connection")
                Console.WriteLine("Update Error")
                Console.WriteLine(".")
                Console.WriteLine("..")
                GoTo Goout
            End If
        Catch ex As Exception
            Console.WriteLine("No Internet Connection")
            Console.WriteLine("Update Error")
            Console.WriteLine(".")
            Console.WriteLine("..")
            GoTo Goout
        End Try

        ' Get Directory of Detail File 
        Dim localfile As String = System.AppDomain.CurrentDomain.BaseDirectory + "/" + file_utama  ' file utama download
        Dim localver As String = System.AppDomain.CurrentDomain.BaseDirectory + "/" + "version.txt"  ' version dari file utama download

        Dim web_source As String = website + file_utama
        Dim web_version As String = website + "version.txt"

        Console.ForegroundColor = ConsoleColor.Yellow
        Console.WriteLine("Checking Version")
        Console.WriteLine(".")
        Console.WriteLine("..")

        wc.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)

        Dim content_current As String = ""
        Dim content_web_version As String = ""
        ' Sizes are compared as strings, so a local length of 1048576 matches a Content-Length
        ' header of "1048576".
        Dim local_size As String = "0"
        Dim http_size As String = "0"
        Try
            content_current = File.ReadAllText(localver)

            local_size = New FileInfo(localfile).Length

            Console.WriteLine("...")
        Catch ex As Exception
            ' The sentinel "." can never equal the remote sentinel ".." or a number, so a missing
            ' local file or version.txt forces a download.
            local_size = "."
        End Try

        Try
            Dim rand As New Random()
            ' The random query string defeats caching, as does the no-store policy set above.
            content_web_version = wc.DownloadString(web_version + "?" + rand.Next.ToString)
            ' The stream is opened only to fill ResponseHeaders, then closed without reading the
            ' body.
            wc.OpenRead(web_source).Close()
            Dim bytes_total As Int64 = Convert.ToInt64(wc.ResponseHeaders("Content-Length"))
            http_size = bytes_total

            Console.WriteLine("....")

        Catch ex As Exception
            http_size = ".."
        End Try
        Try
            ' Either a changed version text or a changed size triggers the update.
            If content_current <> content_web_version Or local_size <> http_size Then
                Console.WriteLine("Downloading New Version")
                Console.WriteLine("Please Wait.....")

                Dim processlist = Process.GetProcesses
                For Each p As Process In processlist
                    ' Running copies of the main executable are killed so its file can be
                    ' overwritten.
                    If p.ProcessName = Path.GetFileNameWithoutExtension(file_utama) Then
                        p.Kill()
                    End If
                Next

                Try
                    File.ReadAllText(System.AppDomain.CurrentDomain.BaseDirectory + "/" + file_utama)

                Catch ex As Exception

                End Try

                Dim rand As New Random()
                ' The executable is fetched before version.txt, so a failed download leaves the
                ' old version text and the next run retries.
                wc.DownloadFile(website + file_utama + "?" + rand.Next.ToString, System.AppDomain.CurrentDomain.BaseDirectory + "/" + file_utama)
                wc.DownloadFile(website + "version.txt?" + rand.Next.ToString, System.AppDomain.CurrentDomain.BaseDirectory + "/" + "version.txt")

                Console.WriteLine("Update Complete")

            Else

            End If
        Catch
            ' Any download or kill failure ends here, and the program still falls through to the
            ' launch.
            Console.WriteLine("Update Error")
            MsgBox("Security Option must set to Everyone")
        End Try


        wc.Dispose()

        Console.WriteLine("Running Program")
        System.Threading.Thread.Sleep(1000)

Goout:
        ' Launch happens only if the executable exists, whether updated, unchanged or skipped.
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "/" + file_utama) Then Process.Start(System.AppDomain.CurrentDomain.BaseDirectory + "/" + file_utama)

    End Sub

End Module
