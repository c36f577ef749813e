Imports Xunit

''' <summary>
''' Searches shader packs through ModResourceDownload and downloads one of them. The file must land
''' in the shaderpacks folder of the 1.20.1 instance that TestBase creates, the only version
''' present.
''' </summary>
Public Class ResourceTests
    Inherits TestBase

    <Fact>
    Public Sub SearchThenDownloadShader()
        Dim Top = ModResourceDownload.SearchResources("shader", "")
        Assert.Equal({"Complementary Shaders", "Sky Shader"}, Top.Select(Function(H) H.Value(Of String)("title")).ToArray())
        Dim Hit = ModResourceDownload.SearchResources("shader", "sky").Single()
        Dim Target = ModResourceDownload.DownloadResource("shader", Hit.Value(Of String)("project_id"))
        Assert.Equal(IO.Path.Combine(McFolder, "versions", "1.20.1", "shaderpacks", "sky-shader-1.0.zip"), Target)
        Using Archive = IO.Compression.ZipFile.OpenRead(Target)
            ' The downloaded file must be a readable zip holding one entry.
            Assert.Equal("pack.mcmeta", Archive.Entries.Single().Name)
        End Using
    End Sub

End Class
