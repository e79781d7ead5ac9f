' Stand-in for GitHub's releases API, used by the update check (GitHubUpdater).
' Serves on 127.0.0.1 the latest of the releases kept in a folder:
'   <folder>/<any name>/release.json   {"tag_name": "v1.6.0", "body": "notes", "published_at": "2025-03-01T10:00:00Z"}
'   <folder>/<any name>/*.zip          the release's assets
' GET .../releases/latest     -> JSON in GitHub's shape (tag_name, body, published_at,
'                                assets[name, browser_download_url, size]) of the release with
'                                the latest published_at; 404 when the folder has no release.
' GET /download/<name>/<file> -> that asset.
' Usage: ReleaseServer <port> [folder]   (folder defaults to "releases")
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Module ReleaseServer

    Sub Main(args As String())
        If args.Length < 1 Then
            Console.WriteLine("Usage: ReleaseServer <port> [folder]")
            Environment.Exit(2)
        End If
        Dim port = Integer.Parse(args(0))
        Dim folder = Path.GetFullPath(If(args.Length > 1, args(1), "releases"))

        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Release server on http://127.0.0.1:{port}/repos/example-dev/MiriLor/releases/latest, folder {folder}")

        Do
            Dim ctx = listener.GetContext()
            Try
                Serve(ctx, folder, port)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Try : ctx.Response.StatusCode = 500 : Catch : End Try
            Finally
                Try : ctx.Response.Close() : Catch : End Try
            End Try
        Loop
    End Sub

    Private Sub Serve(ctx As HttpListenerContext, folder As String, port As Integer)
        Dim urlPath = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath)
        Console.WriteLine($"{ctx.Request.HttpMethod} {urlPath}")

        If urlPath.EndsWith("/releases/latest", StringComparison.OrdinalIgnoreCase) Then
            Dim latest = FindLatest(folder)
            If latest Is Nothing Then
                ctx.Response.StatusCode = 404
                Return
            End If
            Dim json = JObject.Parse(File.ReadAllText(Path.Combine(latest, "release.json")))
            Dim assets As New JArray()
            For Each zip In Directory.GetFiles(latest, "*.zip")
                assets.Add(New JObject From {
                    {"name", Path.GetFileName(zip)},
                    {"browser_download_url", $"http://127.0.0.1:{port}/download/{Uri.EscapeDataString(Path.GetFileName(latest))}/{Uri.EscapeDataString(Path.GetFileName(zip))}"},
                    {"size", New FileInfo(zip).Length}
                })
            Next
            json("assets") = assets
            Dim body = Encoding.UTF8.GetBytes(json.ToString())
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            Return
        End If

        ' /download/<release folder>/<file>
        Dim parts = urlPath.Trim("/"c).Split("/"c)
        If parts.Length = 3 AndAlso parts(0) = "download" AndAlso parts(1) <> ".." AndAlso parts(2) <> ".." Then
            Dim assetPath = Path.Combine(folder, parts(1), parts(2))
            If File.Exists(assetPath) Then
                Dim data = File.ReadAllBytes(assetPath)
                ctx.Response.ContentType = "application/zip"
                ctx.Response.ContentLength64 = data.Length
                ctx.Response.OutputStream.Write(data, 0, data.Length)
                Return
            End If
        End If
        ctx.Response.StatusCode = 404
    End Sub

    ' The release folder whose release.json has the latest published_at, or Nothing.
    Private Function FindLatest(folder As String) As String
        If Not Directory.Exists(folder) Then Return Nothing
        Dim best As String = Nothing
        Dim bestDate As Date = Date.MinValue
        For Each d In Directory.GetDirectories(folder)
            Dim jsonPath = Path.Combine(d, "release.json")
            If Not File.Exists(jsonPath) Then Continue For
            Dim published = CDate(JObject.Parse(File.ReadAllText(jsonPath))("published_at"))
            If best Is Nothing OrElse published > bestDate Then
                best = d
                bestDate = published
            End If
        Next
        Return best
    End Function

End Module
