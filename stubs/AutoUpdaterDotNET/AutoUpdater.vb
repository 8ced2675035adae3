' Stand-in for the AutoUpdater.NET library (NuGet Autoupdater.NET.Official, not served here):
' only the members that Update_Module calls, written from those callers.

''' <summary>The result of an update check: whether the offer is newer, its version and its download address.</summary>
Public Class UpdateInfoEventArgs
    Inherits EventArgs

    Public Property IsUpdateAvailable As Boolean
    Public Property CurrentVersion As Version
    Public Property DownloadURL As String
End Class

Public Class AutoUpdater

    Public Shared Mandatory As Boolean
    Public Shared DownloadPath As String
    Public Shared ReportErrors As Boolean
    Public Shared AppTitle As String
    Public Shared InstalledVersion As Version

    Public Shared Event ApplicationExitEvent()
    Public Shared Event CheckForUpdateEvent(args As UpdateInfoEventArgs)

    ''' <summary>
    ''' Fetches the XML (&lt;item&gt;&lt;version/&gt;&lt;url/&gt;&lt;/item&gt;) in the background and raises
    ''' CheckForUpdateEvent on the caller's synchronization context; a failed check offers no update.
    ''' </summary>
    Public Shared Sub Start(appCast As String)
        Dim context = If(SynchronizationContext.Current, New SynchronizationContext)
        ThreadPool.QueueUserWorkItem(
            Sub()
                Dim args As New UpdateInfoEventArgs
                Dim failure As Exception = Nothing
                Try
                    Dim item = XElement.Parse(New WebClient().DownloadString(appCast))
                    args.CurrentVersion = Version.Parse(item.Element("version").Value)
                    args.DownloadURL = item.Element("url").Value
                    args.IsUpdateAvailable = args.CurrentVersion > InstalledVersion
                Catch ex As Exception
                    failure = ex
                End Try
                context.Post(
                    Sub()
                        If failure IsNot Nothing AndAlso ReportErrors Then MessageBox.Show(failure.Message, AppTitle)
                        RaiseEvent CheckForUpdateEvent(args)
                    End Sub, Nothing)
            End Sub)
    End Sub

    ''' <summary>
    ''' Offers the update in a modal dialog. Update downloads the file into DownloadPath, starts it and
    ''' raises ApplicationExitEvent; closing the dialog just returns. There is no button to skip it.
    ''' </summary>
    Public Shared Sub ShowUpdateForm(args As UpdateInfoEventArgs)
        Using dialog As New Form With {.Text = AppTitle, .Width = 360, .Height = 160}
            Dim updateButton As New Button With {.Text = "Update", .Dock = DockStyle.Bottom}
            AddHandler updateButton.Click,
                Sub()
                    Dim target = Path.Combine(DownloadPath, Path.GetFileName(New Uri(args.DownloadURL).LocalPath))
                    Call New WebClient().DownloadFile(args.DownloadURL, target)
                    Process.Start(target)
                    RaiseEvent ApplicationExitEvent()
                End Sub
            dialog.Controls.Add(New Label With {.Dock = DockStyle.Fill,
                .Text = "Installed version: " & InstalledVersion.ToString & vbCrLf & "New version: " & args.CurrentVersion.ToString})
            dialog.Controls.Add(updateButton)
            dialog.ShowDialog()
        End Using
    End Sub

End Class
