' Checks for a newer build through AutoUpdater.NET and reports the installed version to the update
' server. Check_Update first hooks the exit and check-result handlers, then reads the version of
' the executable in the current directory and passes it both to AutoUpdater and to
' Send_Update_Notification. The notification joins product, version and local MAC addresses,
' XOR-encrypts them with a key built from character codes, base64-encodes the result and POSTs it.
' The check-result handler ends the running tool before showing the update form.
Imports System.IO
Imports System.Net
Imports AutoUpdaterDotNET
Imports System.Net.NetworkInformation
Imports System.Text


Module Update_Module

#Region "Deklarationen"

    Public Update_URL As String = "https://update.example"
    ''' <summary>
    ''' Used in three places: as the executable whose file version is read, as the file whose
    ''' absence aborts the check, and, without ".exe", as the process name to kill.
    ''' </summary>
    Public Update_Filename = "LautFM_DesktopTool.exe"
    Public Update_Produkt As String = "lautfm_anzeige"
    Public Update_XML As String = "update.xml"
#End Region

#Region "Update_notification"

    Public Sub Send_Update_Notification(ByVal myversion As Version)

        Dim maddress, versionText, myparameter As String

        maddress = Get_Mac()
        versionText = myversion.ToString

        myparameter = Update_Produkt & "##" & versionText & "##" & maddress

        Dim key As String = AscToString(75, 69, 89, 95, 80, 76, 65, 67, 69, 72, 79, 76, 68, 69, 82)

        ' Encrypt already returns base64, and ToBase64 wraps that text in base64 again, so the
        ' receiver must decode twice before XOR-decrypting.
        Dim b64 As String = ToBase64(Encrypt(myparameter, key))

        Dim url As String = Update_URL & "/index.php?package=update"

        ' Any failure in the request is swallowed, so the update check is never interrupted by the
        ' notification.
        Try

            ' Create a request using a URL that can receive a post.
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)

            ' Set the Method property of the request to POST.
            ' Create POST data and convert it to a byte array.
            Dim Encoder As New Text.UTF8Encoding
            Dim postData As String = "version=" & b64
            Dim byteArray() As Byte = Encoder.GetBytes(postData)

            ' Set the ContentType property of the WebRequest.
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' Set the ContentLength property of the WebRequest.
            request.ContentLength = byteArray.Length

            Dim response As WebResponse

            ' Write the data to the request stream.
            Using requestStream As Stream = request.GetRequestStream
                requestStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' Get the response.

            response = request.GetResponse()


            ' The response body is never read; the reader and response are only closed to release
            ' the connection.
            Dim responseReader As StreamReader = New StreamReader(response.GetResponseStream())
            responseReader.Close()
            response.Close()


        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Update-Check"


    Public Sub Check_Update()

        ' Set process-wide before AutoUpdater downloads, so every later HTTPS request uses TLS
        ' 1.2.
        ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        AddHandler AutoUpdater.ApplicationExitEvent, AddressOf Application_Exit
        AddHandler AutoUpdater.CheckForUpdateEvent, AddressOf Application_update

        AutoUpdater.Mandatory = True

        AutoUpdater.DownloadPath = Environment.CurrentDirectory
        AutoUpdater.ReportErrors = False
        AutoUpdater.AppTitle = "Laut.FM Höreranzeige"

        ' Without the executable there is no version to compare, so the application quits and
        ' Return skips the parsing below.
        If Not File.Exists(Environment.CurrentDirectory & "\" & Update_Filename) Then
            Application.Exit()
            Return
        End If

        Dim fileVersion = Version.Parse(FileVersionInfo.GetVersionInfo(Update_Filename).FileVersion)
        Dim stringfvers As String = fileVersion.Major.ToString & "." & fileVersion.Minor.ToString & ".0." & fileVersion.Build.ToString
        Dim currentversion As New Version(stringfvers)
        ' The current version of the application
        AutoUpdater.InstalledVersion = currentversion
        ' Resolves to Update_URL/software_updates/lautfm_anzeige/update.xml.
        AutoUpdater.Start(Update_URL & "/software_updates/" & Update_Produkt & "/" & Update_XML)
        Send_Update_Notification(currentversion)

    End Sub

#Region "Es wird die Mac-Adresse der Netzkarten ermittelt!"

    ''' <summary>
    ''' Returns the physical addresses of all non-loopback, non-tunnel adapters joined by "|", or an
    ''' empty string when none qualify.
    ''' </summary>
    Private Function Get_Mac()

        Dim macadd As String
        macadd = ""
        For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
            If adapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then

                If adapter.NetworkInterfaceType <> NetworkInterfaceType.Tunnel Then

                    If macadd = "" Then
                        macadd = adapter.GetPhysicalAddress().ToString()
                    Else
                        macadd = macadd & "|" & adapter.GetPhysicalAddress().ToString()

                    End If

                End If

            End If
        Next
        Return macadd
    End Function
#End Region

#Region "Update_Exit_Abfrage"

    Public Sub Application_Exit()
        Console.WriteLine("Application_Exit")
        End
    End Sub


    Public Sub Application_update(ByVal args As UpdateInfoEventArgs)
        Console.WriteLine("Application_update")

        If args.IsUpdateAvailable Then

            Dim _processes() As Process
            _processes = Diagnostics.Process.GetProcessesByName(Update_Filename.Replace(".exe", ""))
            ' Only the first matching process is killed; others with the same name keep running.
            If _processes.Length > 0 Then
                _processes(0).Kill()
            End If

            AutoUpdater.ShowUpdateForm(args)

        End If

        ' Runs whether or not an update was found, so the tool always exits after the check result
        ' arrives.
        Application.Exit()

    End Sub

#End Region

#End Region

#Region "Encrypt & Decrypt!"

    Public Function ToBase64(sText As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(sText))
    End Function

    Public Function FromBase64(sText As String) As String
        Dim decbuff As Byte() = Convert.FromBase64String(sText)
        Return System.Text.Encoding.Default.GetString(decbuff)
    End Function

    ''' <summary>
    ''' Reverses Encrypt, since XOR with the same key character restores the original; the input
    ''' must be Encrypt's base64 output.
    ''' </summary>
    Public Function Decrypt(enc As String, key As String) As String
        Dim dec As String = ""
        enc = System.Text.Encoding.Default.GetString(System.Convert.FromBase64String(enc))
        For i As Integer = 0 To enc.Length - 1
            dec += Chr(Asc(enc.Substring(i, 1)) Xor Asc(key.Substring(i Mod key.Length, 1)))
        Next

        Return dec
    End Function

    Public Function Encrypt(dec As String, key As String) As String
        Dim enc As String = ""
        For i As Integer = 0 To dec.Length - 1
            ' The key repeats cyclically: with the 15-character key here, position 16 uses key
            ' index 1. An empty key would make Mod divide by zero.
            enc += Chr(Asc(dec.Substring(i, 1)) Xor Asc(key.Substring(i Mod key.Length, 1)))
        Next
        enc = System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(enc))
        Return enc
    End Function


#Region "Asc nach String"

    ''' <summary>
    ''' Each code arrives as a String through the ParamArray and is converted back to a number by
    ''' Chr; codes are appended in argument order.
    ''' </summary>
    Public Function AscToString(ParamArray nAsc As String()) As String
        Dim X As Integer, sString As String = ""
        For X = 0 To UBound(nAsc)
            sString = sString & Chr(nAsc(X))
        Next
        AscToString = sString
    End Function

#End Region

#End Region

End Module
