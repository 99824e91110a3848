' Stand-in for the official modpack service that OfficialPackApi calls, which cannot be had here.
' Usage: OfficialPackServer <data folder> <port> [secret]
Module Program

    Sub Main(Args As String())
        Dim Server As New Server(Args(0), Integer.Parse(Args(1)), If(Args.Length > 2, Args(2), Server.DefaultSecret))
        Console.WriteLine($"官方整合包服务替身已启动：{Server.BaseUrl}（数据目录：{Args(0)}）")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
