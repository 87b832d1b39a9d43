Imports Sydadex.Common

Public Class LocalLocationsTests

    <Theory>
    <InlineData("file:///tmp/l/a.txt", "FileInfoLocation /tmp/l/a.txt", "DirectoryInfoLocation /tmp/l/a.txt")>
    <InlineData("/tmp/l/a.txt", "FileInfoLocation /tmp/l/a.txt", "DirectoryInfoLocation /tmp/l/a.txt")>
    <InlineData("http://127.0.0.1:9/a/b.txt?q=1", "UriLocation http://127.0.0.1:9/a/b.txt?q=1", "UriLocation http://127.0.0.1:9/a/b.txt/?q=1")>
    <InlineData("github://o.r.main/d/a.txt", "GitHubFileLocation github://o.r.main/d/a.txt", "GitHubDirectoryLocation github://o.r.main/d/a.txt/")>
    <InlineData("s3://b.eu-west-1/k/a.txt", "AmazonS3FileLocation s3://b.eu-west-1/k/a.txt", "AmazonS3DirectoryLocation s3://b.eu-west-1/k/a.txt/")>
    <InlineData("calendas://h/f/a.txt", "CalendasFileLocation calendas://h/f/a.txt", "CalendasDirectoryLocation calendas://h/f/a.txt/")>
    <InlineData("https://github.com/o/r/blob/main/d/a%20b.txt", "GitHubFileLocation github://o.r.main/d/a b.txt", "GitHubDirectoryLocation github://o.r.main/d/a b.txt/")>
    <InlineData("https://github.com/o/r", "GitHubFileLocation github://o.r.master/", "GitHubDirectoryLocation github://o.r.master/")>
    <InlineData("https://app.calendas.com/f/a.txt", "CalendasFileLocation https://app.calendas.com/f/a.txt", "CalendasDirectoryLocation https://app.calendas.com/f/a.txt/")>
    <InlineData("https://b.s3.eu-west-1.amazonaws.com/k/a.txt", "AmazonS3FileLocation s3://b.eu-west-1/k/a.txt", "AmazonS3DirectoryLocation s3://b.eu-west-1/k/a.txt/")>
    <InlineData("https://s3.eu-west-1.amazonaws.com/b/k/a.txt", "AmazonS3FileLocation s3://b.eu-west-1/k/a.txt", "AmazonS3DirectoryLocation s3://b.eu-west-1/k/a.txt/")>
    <InlineData("https://b.s3-eu-west-1.amazonaws.com/k/a.txt", "AmazonS3FileLocation s3://b.eu-west-1/k/a.txt", "AmazonS3DirectoryLocation s3://b.eu-west-1/k/a.txt/")>
    <InlineData("https://s3.amazonaws.com/k/a.txt", "AmazonS3FileLocation s3://s3.amazonaws.com.us-east-1/k/a.txt", "AmazonS3DirectoryLocation s3://s3.amazonaws.com.us-east-1/k/a.txt/")>
    Public Sub SerializersMakeTheLocationOfEachAddress(address As String, file As String, folder As String)
        Dim f = address.ToFileLocation
        Dim d = address.ToDirectoryLocation
        ' Both results are compared in one array, so a failure shows the file and folder forms
        ' side by side.
        Assert.Equal({file, folder}, {$"{f.GetType.Name} {f.Localizator}", $"{d.GetType.Name} {d.Localizator}"})
    End Sub

    ''' <summary>
    ''' Bare paths are wrapped in GenericPathString and given straight to the serializers, bypassing
    ''' the address extensions; a Nothing folder means the directory serializer must yield no item
    ''' for that path.
    ''' </summary>
    <Theory>
    <InlineData("github://o.r.main/d/a.txt", "GitHubFileLocation", "GitHubDirectoryLocation")>
    <InlineData("s3://b.eu-west-1/k/a.txt", "AmazonS3FileLocation", "AmazonS3DirectoryLocation")>
    <InlineData("calendas://h/a.txt", "CalendasFileLocation", Nothing)>
    <InlineData("d/a.txt", "FileInfoLocation", "DirectoryInfoLocation")>
    Public Sub SerializersMakeTheLocationOfEachPath(path As String, file As String, folder As String)
        Dim f = New FileLocationSerializer(New GenericPathString(path)).Item
        Assert.Equal(file, f.GetType.Name)
        ' Only the suffix is checked, so any prefix the serializer puts in front of the path still
        ' passes.
        Assert.EndsWith(path, f.Localizator)
        ' The null-conditional access turns a missing directory item into Nothing, which matches
        ' the Nothing expected for the calendas path.
        Assert.Equal(folder, New DirectoryLocationSerializer(New GenericPathString(path)).Item?.GetType.Name)
    End Sub

    ''' <summary>
    ''' The virtual-hosted form "b.s3.amazonaws.com" carries no region and must throw; the message
    ''' has to quote the whole address in parentheses.
    ''' </summary>
    <Fact> Public Sub AnUnknownS3HostIsRejected()
        Dim e = Assert.Throws(Of SydadexException)(Function() "https://b.s3.amazonaws.com/k".ToFileLocation)
        Assert.Contains("(https://b.s3.amazonaws.com/k)", e.Message)
    End Sub

    ''' <summary>
    ''' The expected text packs BucketName, Uri and S3Uri. The last dotted label of the host is the
    ''' region, so "my.b.eu-west-1" gives bucket "my.b". A dotted bucket gets a path-style https
    ''' URL, and an undotted one a virtual-hosted URL. With no region, us-east-1 is used.
    ''' </summary>
    <Theory>
    <InlineData("s3://b.eu-west-1/", "b https://b.s3-eu-west-1.amazonaws.com/ s3://b.eu-west-1/")>
    <InlineData("s3://my.b.eu-west-1/", "my.b https://s3.eu-west-1.amazonaws.com/my.b/ s3://my.b.eu-west-1/")>
    <InlineData("s3://b/", "b https://b.s3-us-east-1.amazonaws.com/ s3://b.us-east-1/")>
    Public Sub AmazonS3BucketFromAnS3Uri(uri As String, expected As String)
        Dim bucket As New AmazonS3Bucket(New Uri(uri))
        Assert.Equal(expected, $"{bucket.BucketName} {bucket.Uri} {bucket.S3Uri}")
        ' FilesUri must equal S3Uri for every case above.
        Assert.Equal(bucket.S3Uri, bucket.FilesUri)
    End Sub

    ''' <summary>
    ''' The converter is cast to its concrete class and then to IMarkdownConverter to call the
    ''' interface member. The heading must get the id "title", the pipe table must render, and the
    ''' trailing blank lines must leave nothing after the closing table tag.
    ''' </summary>
    <Fact> Public Sub MarkdownConverterGivesHtmlWithAdvancedExtensions()
        Dim html = DirectCast(DirectCast(Statics.MarkdownConverter, MarkdownConverter), IMarkdownConverter).MarkDownTransform($"# Title{vbLf}{vbLf}| a | b |{vbLf}|---|---|{vbLf}| 1 | 2 |{vbLf}{vbLf}", Nothing)
        Assert.StartsWith("<h1 id=""title"">Title</h1>", html)
        Assert.EndsWith("</table>", html)
    End Sub

    ''' <summary>
    ''' NetFrameworkVersion reads "Not detected" and IsCompatible is False, while FullName comes
    ''' from Environment.OSVersion.
    ''' </summary>
    <Fact> Public Sub OperatingSystemReportsWithoutTheRegistryAndCompilesScss()
        Dim os = DirectCast(Statics.OperatingSystem, OperatingSystem)
        Assert.Equal({"Not detected", Environment.OSVersion.ToString, "False"}, {os.NetFrameworkVersion, os.FullName, os.IsCompatible.ToString})
        ' The header uses vbCrLf, but the later lines use Environment.NewLine.
        Assert.StartsWith($"SYSTEM INFO{vbCrLf}===========", os.SystemInfo)
        Assert.Contains($"SO: {Environment.OSVersion}{Environment.NewLine}Framework .NET: Not detected", os.SystemInfo)
        ' The SCSS variable and nested rule must compile to a flat "a b" selector; the pattern
        ' tolerates any whitespace around the declaration.
        Assert.Matches("a b \{\s*color: red;\s*\}", os.ToCSS("$c: red; a { b { color: $c; } }"))
    End Sub
End Class
