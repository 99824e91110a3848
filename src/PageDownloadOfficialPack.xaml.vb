' Lists official modpacks fetched through OfficialPackApi, lets the user filter and page through
' them, and installs or updates them in the selected game folder. A LoaderTask fetches the list,
' then Load_OnFinish scans the versions folder for install markers, rebuilds the version and tag
' choices, and calls ApplyFilter, which narrows AllPacks into FilteredPacks and hands off to
' RenderList for the current page. On click, each card either updates an existing instance or
' picks a version and installs it. Network and file work runs through RunInThread, and hints,
' dialogs and list rebuilds made from worker code go back through RunInUi. After any install or
' update, ScanInstalled followed by RenderList refreshes the installed labels.
Imports System.IO
Imports MeloongCore
Imports MeloongCore.Extensions

Public Class PageDownloadOfficialPack
    Inherits MyPageRight
    Implements IRefreshable

    ''' <summary>
    ''' Number of cards per page; RenderList and BtnPageRight_Click both derive the page count from
    ''' it.
    ''' </summary>
    Private Const PageSize As Integer = 20
    Private Loader As LoaderTask(Of Boolean, List(Of OfficialPackApi.Entry))
    Private AllPacks As New List(Of OfficialPackApi.Entry)
    Private FilteredPacks As New List(Of OfficialPackApi.Entry)
    ''' <summary>
    ''' Maps a pack slug, compared case-insensitively, to the marker found in an instance folder; if
    ''' two folders carry the same slug, the one enumerated last wins.
    ''' </summary>
    Private InstalledPacks As New Dictionary(Of String, OfficialPackApi.InstalledPack)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Zero-based index into FilteredPacks in steps of PageSize; searching, resetting and reloading
    ''' set it back to 0.
    ''' </summary>
    Private PageIndex As Integer
    Private HasLoaded As Boolean
    ''' <summary>
    ''' Makes the first PageEnter after loading a no-op, so only later visits restart the loader.
    ''' </summary>
    Private HasEntered As Boolean
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The loader is set up only on the first Loaded event; later Loaded events just scroll
        ' back to the top.
        If Not HasLoaded Then
            HasLoaded = True
            Loader = New LoaderTask(Of Boolean, List(Of OfficialPackApi.Entry))("官方整合包列表", AddressOf LoadList)
            PageLoaderInit(Load, PanLoad, PanContent, PanAlways, Loader, AddressOf Load_OnFinish, AddressOf LoaderInput, True)
            Return
        End If
        PanBack.ScrollToHome()
    End Sub

    Public Sub Refresh() Implements IRefreshable.Refresh
        If Not HasLoaded Then Return
        PageLoaderRestart()
    End Sub

    Private Sub Page_Enter() Handles Me.PageEnter
        If Not HasLoaded Then Return
        If Not HasEntered Then
            HasEntered = True
        Else
            PageLoaderRestart()
        End If
    End Sub

    ''' <summary>
    ''' The loader input is a constant because fetching the list takes no parameters.
    ''' </summary>
    Private Function LoaderInput() As Boolean
        Return True
    End Function

    Private Sub LoadList(Task As LoaderTask(Of Boolean, List(Of OfficialPackApi.Entry)))
        ' Runs as the loader's work; whatever FetchPacks returns becomes the task output read in
        ' Load_OnFinish.
        Task.Output = OfficialPackApi.FetchPacks()
    End Sub

    Private Sub Load_OnFinish(Task As LoaderTask(Of Boolean, List(Of OfficialPackApi.Entry)))
        ' A Nothing output becomes an empty list, because the LINQ calls in BuildFilterOptions and
        ' ApplyFilter would throw on Nothing.
        AllPacks = If(Task.Output, New List(Of OfficialPackApi.Entry))
        ' The scan runs before filtering so that the cards built by RenderList can see the
        ' installed versions.
        ScanInstalled()
        BuildFilterOptions()
        PageIndex = 0
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Rebuilds InstalledPacks from scratch by reading a marker in each subfolder of versions;
    ''' folders with no marker or a blank slug are skipped, and a missing versions folder leaves the
    ''' map empty.
    ''' </summary>
    Private Sub ScanInstalled()
        InstalledPacks.Clear()
        Dim VersionsDir As String = Path.Combine(McFolderSelected, "versions")
        If Not Directory.Exists(VersionsDir) Then Return
        For Each NewDir In Directory.GetDirectories(VersionsDir)
            Dim Marker = OfficialPackApi.ReadMarker(NewDir)
            If Marker Is Nothing OrElse String.IsNullOrWhiteSpace(Marker.Slug) Then Continue For
            InstalledPacks(Marker.Slug) = Marker
        Next
    End Sub

    ''' <summary>
    ''' Repopulates both filter boxes from the loaded packs while keeping what the user had chosen
    ''' or typed.
    ''' </summary>
    Private Sub BuildFilterOptions()
        Dim LastVersion = TextSearchVersion.Text
        TextSearchVersion.Items.Clear()
        TextSearchVersion.Items.Add(New MyComboBoxItem With {.Content = "全部 (也可自行输入)"})
        ' Versions are ordered as strings, not as version numbers, so descending order puts "1.9"
        ' before "1.20".
        For Each NewVersion In AllPacks.Select(Function(P) P.McVersion).Where(Function(V) Not String.IsNullOrWhiteSpace(V)).
                Distinct().OrderByDescending(Function(V) V)
            TextSearchVersion.Items.Add(New MyComboBoxItem With {.Content = NewVersion})
        Next
        ' Restores the earlier text so a reload keeps a version typed by hand; a blank value falls
        ' back to the label of the "all" entry.
        TextSearchVersion.Text = If(String.IsNullOrWhiteSpace(LastVersion), "全部 (也可自行输入)", LastVersion)

        ' The old tag is saved by its Tag value, because the item objects are replaced below.
        Dim LastTagName = (TryCast(ComboSearchTag.SelectedItem, MyComboBoxItem))?.Tag?.ToString()
        ComboSearchTag.Items.Clear()
        ComboSearchTag.Items.Add(New MyComboBoxItem With {.Content = "全部", .Tag = ""})
        For Each NewTag In AllPacks.SelectMany(Function(P) P.Tags).Where(Function(T) Not String.IsNullOrWhiteSpace(T)).
                Distinct().OrderBy(Function(T) T)
            ComboSearchTag.Items.Add(New MyComboBoxItem With {.Content = NewTag, .Tag = NewTag})
        Next
        ' Defaults to the "all" entry; the loop then selects the old tag only if it still exists
        ' among the loaded packs.
        ComboSearchTag.SelectedIndex = 0
        If Not String.IsNullOrWhiteSpace(LastTagName) Then
            For Each Item As MyComboBoxItem In ComboSearchTag.Items
                If Item.Tag?.ToString() = LastTagName Then
                    ComboSearchTag.SelectedItem = Item
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every filter must pass for a pack to stay, and a blank filter passes every pack.
    ''' </summary>
    Private Sub ApplyFilter()
        Dim KeyWord = TextSearchName.Text.Trim()
        Dim VersionFilter = TextSearchVersion.Text.Trim()
        ' The label of the "all" entry counts as no filter. A typed version must match exactly
        ' apart from case, so "1.20" does not match "1.20.1".
        If VersionFilter = "全部 (也可自行输入)" Then VersionFilter = ""
        Dim LoaderFilter = (TryCast(ComboSearchLoader.SelectedItem, MyComboBoxItem))?.Tag?.ToString()
        Dim TagFilter = (TryCast(ComboSearchTag.SelectedItem, MyComboBoxItem))?.Tag?.ToString()
        FilteredPacks = AllPacks.Where(Function(P)
                                           ' The keyword excludes a pack only when it is absent
                                           ' from all three of name, summary and description,
                                           ' ignoring case.
                                           If Not KeyWord = "" AndAlso
                                              P.Name.IndexOf(KeyWord, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                                              P.Summary.IndexOf(KeyWord, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                                              P.Description.IndexOf(KeyWord, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
                                           If Not VersionFilter = "" AndAlso
                                              Not String.Equals(P.McVersion, VersionFilter, StringComparison.OrdinalIgnoreCase) Then Return False
                                           If Not LoaderFilter = "all" AndAlso
                                              Not String.Equals(P.Loader, LoaderFilter, StringComparison.OrdinalIgnoreCase) Then Return False
                                           ' Tags match exactly, case included. VB's = treats
                                           ' Nothing as equal to "", so a tag item without a Tag
                                           ' also means no tag filter.
                                           If Not TagFilter = "" AndAlso Not P.Tags.Any(Function(T) String.Equals(T, TagFilter, StringComparison.Ordinal)) Then Return False
                                           Return True
                                       End Function).ToList()
        RenderList()
    End Sub

    ''' <summary>
    ''' Replaces the card panel with the current page, or with a hint when nothing matches, then
    ''' syncs the pager controls.
    ''' </summary>
    Private Sub RenderList()
        PanProjects.Children.Clear()
        If FilteredPacks.Count = 0 Then
            PanProjects.Children.Add(New MyHint With {.Text = "没有符合条件的官方整合包。" & vbCrLf & "可以更换版本、加载器或搜索关键词后重试。", .Theme = MyHint.Themes.Blue, .Margin = New Thickness(6, 4, 6, 8)})
        Else
            ' With PageIndex 2 the page shows items 40 to 59; Skip and Take simply return fewer
            ' items near the end.
            Dim StartIndex = PageIndex * PageSize
            For Each NewPack In FilteredPacks.Skip(StartIndex).Take(PageSize)
                PanProjects.Children.Add(BuildPackItem(NewPack))
            Next
        End If
        ' VB's / divides as floating point, so 45 packs give Ceiling(2.25) = 3 pages. Zero packs
        ' still count as one page, so the clamp below stays at 0.
        Dim PageCount = Math.Max(1, CInt(Math.Ceiling(FilteredPacks.Count / PageSize)))
        ' Keeps the page label and arrow states in range when the filtered list has shrunk.
        PageIndex = Math.Min(PageIndex, PageCount - 1)
        CardPages.Visibility = If(PageCount > 1, Visibility.Visible, Visibility.Collapsed)
        LabPage.Text = (PageIndex + 1).ToString()
        BtnPageLeft.IsEnabled = PageIndex > 0
        BtnPageLeft.Opacity = If(PageIndex > 0, 1, 0.2)
        BtnPageRight.IsEnabled = PageIndex < PageCount - 1
        BtnPageRight.Opacity = If(PageIndex < PageCount - 1, 1, 0.2)
        PanBack.ScrollToHome()
    End Sub

    Private Function BuildPackItem(Pack As OfficialPackApi.Entry) As MyResourceItem
        Dim Installed As OfficialPackApi.InstalledPack = Nothing
        ' A pack whose slug has no marker leaves Installed as Nothing, so the card shows no
        ' installed subtitle.
        InstalledPacks.TryGetValue(Pack.Slug, Installed)
        Dim NewItem = New MyResourceItem With {
            .DisableDefaultClick = True,
            .Tag = Pack,
            .Title = Pack.Name,
            .Description = If(String.IsNullOrWhiteSpace(Pack.Summary), Pack.Description, Pack.Summary)
        }
        NewItem.Tags = Pack.Tags
        ' A blank cover URL falls back to the bundled no-icon image.
        NewItem.PathLogo.Source = If(String.IsNullOrWhiteSpace(Pack.CoverUrl),
                                     ModBase.PathImage & "Icons/NoIcon.png", Pack.CoverUrl)
        ' Trim drops the stray space when either the loader name or the game version is empty.
        NewItem.LabVersion.Text = (OfficialPackApi.LoaderName(Pack.Loader) & " " & Pack.McVersion).Trim()
        NewItem.LabDownload.Text = Pack.Downloads.ToString()
        ' UpdatedAt is treated as Unix seconds; 0 or less leaves the time label blank.
        If Pack.UpdatedAt > 0 Then
            NewItem.LabTime.Text = StringUtils.FormatTimeSpan(DateTimeOffset.FromUnixTimeSeconds(Pack.UpdatedAt).LocalDateTime - Date.Now, True)
        Else
            NewItem.LabTime.Text = ""
        End If
        NewItem.LabSource.Text = "官方"
        If Installed IsNot Nothing Then
            ' Versions are compared as plain strings. With 1.0 installed and 1.1 listed, the
            ' subtitle reads "已安装 1.0 · 可更新".
            If Installed.Version = Pack.PackVersion Then
                NewItem.SubTitle = "已安装"
            Else
                NewItem.SubTitle = $"已安装 {Installed.Version} · 可更新"
            End If
        End If
        AddHandler NewItem.Click, Sub()
                                      ' Installed is captured when the card is built. A card whose
                                      ' installed version differs goes to the patch update;
                                      ' otherwise, including when the version already matches,
                                      ' clicking installs again.
                                      If Installed IsNot Nothing AndAlso Not Installed.Version = Pack.PackVersion Then
                                          UpdatePack(Pack, Installed)
                                      Else
                                          SelectAndInstallPack(Pack)
                                      End If
                                  End Sub
        Return NewItem
    End Function

    Private Sub BtnSearchRun_Click(sender As Object, e As RoutedEventArgs) Handles BtnSearchRun.Click
        PageIndex = 0
        ApplyFilter()
    End Sub

    Private Sub BtnSearchReset_Click(sender As Object, e As RoutedEventArgs) Handles BtnSearchReset.Click
        TextSearchName.Text = ""
        TextSearchVersion.Text = "全部 (也可自行输入)"
        TextSearchVersion.SelectedIndex = 0
        ComboSearchLoader.SelectedIndex = 0
        ComboSearchTag.SelectedIndex = 0
        PageIndex = 0
        ApplyFilter()
    End Sub

    Private Sub BtnPageLeft_Click(sender As Object, e As RoutedEventArgs) Handles BtnPageLeft.Click
        If PageIndex <= 0 Then Return
        PageIndex -= 1
        RenderList()
    End Sub

    Private Sub BtnPageRight_Click(sender As Object, e As RoutedEventArgs) Handles BtnPageRight.Click
        ' Recomputed here with the same formula as RenderList, so the right arrow stops on the
        ' last page.
        Dim PageCount = Math.Max(1, CInt(Math.Ceiling(FilteredPacks.Count / PageSize)))
        If PageIndex >= PageCount - 1 Then Return
        PageIndex += 1
        RenderList()
    End Sub

    Private Sub BtnCheckUpdate_Click(sender As Object, e As RoutedEventArgs) Handles BtnCheckUpdate.Click
        ' Rescans first so the update list reflects the instance folders as they are on disk now.
        ScanInstalled()
        Dim Updates = AllPacks.Where(Function(P)
                                         Dim Installed As OfficialPackApi.InstalledPack = Nothing
                                         ' A pack needs an update only if it is both listed in
                                         ' AllPacks and installed with a different version string.
                                         Return InstalledPacks.TryGetValue(P.Slug, Installed) AndAlso Not Installed.Version = P.PackVersion
                                     End Function).ToList()
        If Updates.Count = 0 Then
            Hint("已安装的官方整合包都是最新版本。", HintType.Green)
            Return
        End If
        ' Only a result of 2, matched to the "一键更新" button, starts the batch.
        If MyMsgBox($"发现 {Updates.Count} 个已安装的官方整合包可以更新，是否下载增量补丁并一键更新？",
                    "官方整合包更新", "取消", "一键更新") = 2 Then
            ' The worker reads this copy, since the UI thread may rescan InstalledPacks meanwhile.
            Dim InstalledSnapshot As New Dictionary(Of String, OfficialPackApi.InstalledPack)(InstalledPacks, StringComparer.OrdinalIgnoreCase)
            RunInThread(
                Sub()
                    Dim SuccessCount = 0
                    For Each UpdatablePack In Updates
                        Try
                            ' Each slug in Updates was found in InstalledPacks by the filter
                            ' above, so this lookup finds it in the copy.
                            UpdatePackCore(UpdatablePack, InstalledSnapshot(UpdatablePack.Slug))
                            SuccessCount += 1
                        Catch ex As Exception
                            ' Called before logging, so whatever it throws skips the log and ends
                            ' the batch early.
                            ex.ThrowIfCanceled()
                            ' A failed pack is logged and the loop moves on, so one failure does
                            ' not stop the other updates.
                            Logger.Error(ex, $"一键更新官方整合包失败：{UpdatablePack.Name}", LogBehavior.Toast)
                        End Try
                    Next
                    RunInUi(
                        Sub()
                            ScanInstalled()
                            RenderList()
                            ' Green only when every pack succeeded; 2 of 3, for example, shows
                            ' "2/3" in red.
                            Hint($"官方整合包更新完成：{SuccessCount}/{Updates.Count}", If(SuccessCount = Updates.Count, HintType.Green, HintType.Red))
                        End Sub)
                End Sub)
        End If
    End Sub

    Private Sub UpdatePack(Pack As OfficialPackApi.Entry, Installed As OfficialPackApi.InstalledPack)
        If MyMsgBox($"检测到官方整合包「{Pack.Name}」可更新：{Installed.Version} → {Pack.PackVersion}。{vbCrLf}将下载增量补丁并更新现有实例，是否继续？",
                    "更新官方整合包", "取消", "一键更新") <> 2 Then Return
        RunInThread(
            Sub()
                ' UpdatePackCore rethrows on failure, so the rescan below runs only after a
                ' successful update.
                UpdatePackCore(Pack, Installed)
                RunInUi(
                    Sub()
                        ScanInstalled()
                        RenderList()
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Runs on a worker thread: finds a patch from the installed version, downloads it, applies it
    ''' to the instance folder, then rewrites the marker. Hints go through RunInUi.
    ''' </summary>
    Private Sub UpdatePackCore(Pack As OfficialPackApi.Entry, Installed As OfficialPackApi.InstalledPack)
        ' The temp patch file is named after the slug, with "pack" used when the slug is blank.
        Dim PatchPath = PathTemp & "OfficialPack\patch-" & If(String.IsNullOrWhiteSpace(Pack.Slug), "pack", Pack.Slug) & ".zip"
        Try
            RunInUi(Sub() Hint("正在检查增量补丁…", HintType.Blue, False))
            Dim Info = OfficialPackApi.CheckUpdate(Pack, Installed.Version)
            ' Nothing from CheckUpdate means there is no patch for this version, which counts as a
            ' failure.
            If Info Is Nothing Then Throw New Exception("该版本没有可用的增量补丁，请重新安装完整包")
            OfficialPackApi.DownloadPatch(Info, PatchPath)
            RunInUi(Sub() Hint("正在应用增量补丁…", HintType.Blue, False))
            OfficialPackApi.ApplyPatch(PatchPath, Installed.InstancePath)
            ' The marker is written only after the patch applies, so a failed apply leaves the old
            ' version recorded and the card still offers the update.
            OfficialPackApi.WriteMarker(Pack, Installed.InstancePath)
            RunInUi(Sub() Hint($"官方整合包更新完成：{Pack.Name} → {Pack.PackVersion}", HintType.Green))
        Catch ex As Exception
            ex.ThrowIfCanceled()
            Logger.Error(ex, $"更新官方整合包失败：{Pack.Name}", LogBehavior.Toast)
            RunInUi(Sub() Hint("更新失败：" & ex.Message, HintType.Red))
            ' Rethrown after logging so that callers can count the failure and skip their refresh.
            Throw
        Finally
            ' Errors from deleting the temp file are swallowed so they cannot replace the update's
            ' own result or exception.
            Try
                FileUtils.Delete(PatchPath)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the pack's versions off the UI thread, then installs directly or asks the user to
    ''' choose, depending on how many there are.
    ''' </summary>
    Private Sub SelectAndInstallPack(Pack As OfficialPackApi.Entry)
        RunInThread(
            Sub()
                Dim Versions As List(Of OfficialPackApi.PackVersion)
                Try
                    Versions = OfficialPackApi.FetchPackVersions(Pack)
                Catch ex As Exception
                    ex.ThrowIfCanceled()
                    Logger.Warn(ex, $"读取官方整合包版本失败：{Pack.Name}", LogBehavior.ToastIfDebug)
                    ' A failed fetch is treated like an empty list, so the user gets the "no
                    ' versions" hint instead of an error.
                    Versions = New List(Of OfficialPackApi.PackVersion)
                End Try
                If Versions.Count = 0 Then
                    RunInUi(
                        Sub()
                            Hint($"「{Pack.Name}」还没有可用版本，请联系管理员先添加版本。", HintType.Red)
                        End Sub)
                    Return
                End If
                ' With only one version there is nothing to choose, so the picker is skipped.
                If Versions.Count = 1 Then
                    RunInUi(
                        Sub()
                            InstallPack(Pack.WithVersion(Versions(0)))
                        End Sub)
                    Return
                End If
                RunInUi(
                    Sub()
                        Dim Result = MyMsgBoxSelect(Versions.Select(Of IMyRadio)(
                            Function(Item) New MyRadioBox With {.Text = Item.Version & "  ·  " & OfficialPackApi.FormatSize(Item.FileSize)}).ToList(), $"选择「{Pack.Name}」的版本", "安装", "取消")
                        ' The radios are built in the same order as Versions, so the chosen index
                        ' maps straight back to it; a result with no value means cancelled and
                        ' installs nothing.
                        If Result.HasValue Then InstallPack(Pack.WithVersion(Versions(Result.Value)))
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Called on the UI thread, since it shows hints and a dialog before starting the worker.
    ''' </summary>
    Private Sub InstallPack(Pack As OfficialPackApi.Entry)
        ' Checks run in order: downloads disabled, then no download URL, then the user's
        ' confirmation. Any of them stops the install.
        If ModSecret.RestrictMcDownload Then
            Hint("当前版本已关闭 Minecraft 下载功能，无法安装整合包。", HintType.Red)
            Return
        End If
        If String.IsNullOrWhiteSpace(Pack.DownloadUrl) Then
            Hint("该整合包尚未配置下载文件。", HintType.Red)
            Return
        End If
        If MyMsgBox($"即将下载并安装官方整合包「{Pack.Name}」。{vbCrLf}安装会创建一个新的游戏版本，确定继续吗？",
                    "安装官方整合包", "取消", "开始安装") <> 2 Then Return
        ' The same per-slug naming rule as the patch path, in the same temp folder.
        Dim FilePath = PathTemp & "OfficialPack\" & If(String.IsNullOrWhiteSpace(Pack.Slug), "pack", Pack.Slug) & ".zip"
        Hint("正在下载官方整合包…", HintType.Blue, False)
        RunInThread(
            Sub()
                Try
                    OfficialPackApi.DownloadPack(Pack, FilePath)
                    RunInUi(Sub() Hint("下载完成，正在安装…", HintType.Blue, False))
                    Dim InstanceName = OfficialPackApi.SafeInstanceName(Pack.Name)
                    ' Built from the same SafeInstanceName passed to ModpackInstall below, so it
                    ' points at the folder that install creates.
                    Dim InstanceDir = Path.Combine(McFolderSelected, "versions", InstanceName) & "\"
                    ' Waits on the object ModpackInstall returns before checking the instance
                    ' folder, so the marker goes in after the files are in place.
                    ModModpack.ModpackInstall(FilePath, InstanceName, Nothing).WaitForExit()
                    ' No folder means no marker, so the pack will not show as installed after the
                    ' rescan.
                    If Directory.Exists(InstanceDir) Then OfficialPackApi.WriteMarker(Pack, InstanceDir)
                    RunInUi(
                        Sub()
                            ScanInstalled()
                            RenderList()
                            Hint($"官方整合包安装完成：{Pack.Name}", HintType.Green)
                        End Sub)
                Catch ex As Exception
                    ' Called before logging, so whatever it throws skips the error log and hint.
                    ex.ThrowIfCanceled()
                    Logger.Error(ex, $"安装官方整合包失败：{Pack.Name}", LogBehavior.Toast)
                    RunInUi(Sub() Hint("安装失败：" & ex.Message, HintType.Red))
                Finally
                    ' The downloaded archive is removed whether the install succeeded or failed,
                    ' and deletion errors are ignored.
                    Try
                        FileUtils.Delete(FilePath)
                    Catch
                    End Try
                End Try
            End Sub)
    End Sub

End Class
