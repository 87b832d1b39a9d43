Imports System.Net.Mail
Imports System.Text.Json
Imports Amazon.EC2.Model
Imports Sydadex.Common

''' <summary>The AWS jobs against moto (EC2 and S3 through the SDK, the rest through the AWS CLI) and the Elastic Beanstalk file.</summary>
Public Class AwsTests
    ''' <summary>
    ''' Base endpoint of the mock service. Each aws CLI call gets it as --endpoint-url, and Sent
    ''' reads the mock's recorded data from it.
    ''' </summary>
    Private Shared ReadOnly Url As String = Environment.GetEnvironmentVariable("AWS_ENDPOINT_URL")
    Private Shared ReadOnly S3 As New Amazon.S3.AmazonS3Client()
    ''' <summary>
    ''' Identifiers returned while building the fixture (the certificate ARN, both load balancer
    ''' ARNs, the CloudFront distribution id), keyed by short names. A test value written as "$name"
    ''' is looked up here under name.
    ''' </summary>
    Private Shared ReadOnly Ids As New Dictionary(Of String, String)
    ''' <summary>
    ''' PutData runs at most once per process, on first access, so every test that reads Setup.Value
    ''' or goes through Rows shares one populated mock. If PutData throws, Lazy keeps that exception
    ''' and every later access throws it again.
    ''' </summary>
    Private Shared ReadOnly Setup As New Lazy(Of Boolean)(AddressOf PutData)

    ''' <summary>
    ''' Runs the aws CLI with the endpoint and text output put before the caller's arguments, and
    ''' returns trimmed standard output. A non-zero exit fails the test with the CLI's error text as
    ''' the message.
    ''' </summary>
    Private Shared Function Aws(ParamArray args As String()) As String
        Dim info As New ProcessStartInfo("aws") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each a In {"--endpoint-url", Url, "--output", "text"}.Concat(args)
            ' Single quotes become double quotes, so JSON documents can be written inside VB
            ' string literals without escaping.
            info.ArgumentList.Add(a.Replace("'", """"))
        Next
        Using p = Process.Start(info)
            ' Standard output is read to the end before WaitForExit, so the call returns only
            ' after the CLI has written everything.
            Dim out = p.StandardOutput.ReadToEnd.Trim
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, p.StandardError.ReadToEnd)
            Return out
        End Using
    End Function

    Private Shared Sub Put(bucket As String, key As String, text As String)
        ' Uploads text as an object through the SDK client and blocks until it is stored.
        S3.PutObjectAsync(New Amazon.S3.Model.PutObjectRequest With {.BucketName = bucket, .Key = key, .ContentBody = text}).Wait()
    End Sub

    ''' <summary>
    ''' Builds the whole shared fixture in one pass and returns True, so Lazy(Of Boolean) can run it
    ''' and Assert.True(Setup.Value) can force it.
    ''' </summary>
    Private Shared Function PutData() As Boolean
        S3.PutBucketAsync("taws-views").Wait()
        Dim ec2 As New Amazon.EC2.AmazonEC2Client()
        Dim vpc = ec2.CreateVpcAsync(New CreateVpcRequest("10.77.0.0/16")).Result.Vpc.VpcId
        ec2.CreateSecurityGroupAsync(New CreateSecurityGroupRequest("taws-sg", "taws") With {.VpcId = vpc}).Wait()
        ec2.CreateTagsAsync(New CreateTagsRequest({vpc}.ToList, {New Tag("Name", "taws-tag")}.ToList)).Wait()
        ' Two t3.nano instances (minimum and maximum both 2) and one m5.large, so the used
        ' instance types include these two.
        ec2.RunInstancesAsync(New RunInstancesRequest("ami-12c6146b", 2, 2) With {.InstanceType = "t3.nano"}).Wait()
        ec2.RunInstancesAsync(New RunInstancesRequest("ami-12c6146b", 1, 1) With {.InstanceType = "m5.large"}).Wait()
        Aws("iam", "create-user", "--user-name", "taws-user")
        Aws("iam", "create-access-key", "--user-name", "taws-user")
        For Each p In {"taws-p1", "taws-p2"}
            Aws("iam", "create-policy", "--policy-name", p, "--policy-document", "{'Version':'2012-10-17','Statement':[{'Effect':'Allow','Action':'s3:*','Resource':'*'}]}")
        Next
        ' Each entry is "role policy". taws-r1 appears twice, so the second entry skips
        ' create-role and only attaches a second policy to the existing role.
        ' AttachedRolePoliciesOneRowPerRoleAndPolicy expects all three pairs back as separate
        ' rows.
        For Each rp In {"taws-r1 taws-p1", "taws-r1 taws-p2", "taws-r2 taws-p2"}
            Dim r = rp.Split(" "c)
            If rp <> "taws-r1 taws-p2" Then Aws("iam", "create-role", "--role-name", r(0), "--assume-role-policy-document", "{}")
            ' Policies are attached by an ARN built from a fixed prefix and the policy name, not
            ' by a value returned from create-policy.
            Aws("iam", "attach-role-policy", "--role-name", r(0), "--policy-arn", "arn:aws:iam::123456789012:policy/" & r(1))
        Next
        Ids("cert") = Aws("acm", "request-certificate", "--domain-name", "taws.example", "--query", "CertificateArn")
        ' With text output the queried subnet ids come back tab-separated, hence the split. The
        ' first two are passed to each load balancer.
        Dim subnets = Aws("ec2", "describe-subnets", "--query", "Subnets[?DefaultForAz].SubnetId").Split(vbTab).Take(2)
        For Each lb In {"taws-lb1", "taws-lb2"}
            Ids(lb) = Aws({"elbv2", "create-load-balancer", "--name", lb, "--query", "LoadBalancers[0].LoadBalancerArn", "--subnets"}.Concat(subnets).ToArray)
        Next
        ' Only taws-lb1 gets an HTTPS listener with the certificate; taws-lb2 gets plain HTTP with
        ' none. This is why the listeners test expects the certificate ARN and then an empty
        ' string.
        Aws("elbv2", "create-listener", "--load-balancer-arn", Ids("taws-lb1"), "--protocol", "HTTPS", "--port", "443", "--certificates", "CertificateArn=" & Ids("cert"), "--default-actions", "Type=fixed-response,FixedResponseConfig={StatusCode=200}")
        Aws("elbv2", "create-listener", "--load-balancer-arn", Ids("taws-lb2"), "--protocol", "HTTP", "--port", "80", "--default-actions", "Type=fixed-response,FixedResponseConfig={StatusCode=200}")
        Dim zone = Aws("route53", "create-hosted-zone", "--name", "taws.example", "--caller-reference", "taws", "--query", "HostedZone.Id")
        Dim values = String.Join(",", Enumerable.Range(1, 7).Select(Function(i) $"{{'Value':'10.0.0.{i}'}}"))
        ' The second change adds an alias record with no ResourceRecords. The tests expect its
        ' Value1 to be empty and its alias fields in HostedZoneId and DNSName.
        Aws("route53", "change-resource-record-sets", "--hosted-zone-id", zone, "--change-batch", "{'Changes':[{'Action':'CREATE','ResourceRecordSet':{'Name':'a.taws.example','Type':'A','TTL':60,'ResourceRecords':[" & values &
            "]}},{'Action':'CREATE','ResourceRecordSet':{'Name':'w.taws.example','Type':'A','AliasTarget':{'HostedZoneId':'Z35SXDOTRQ7X7K','DNSName':'lb.example.com','EvaluateTargetHealth':false}}}]}")
        ' One contact string serves as admin, registrant and tech contact.
        Dim contact = "FirstName=A,LastName=B,ContactType=PERSON,AddressLine1=x,City=c,CountryCode=US,ZipCode=1,PhoneNumber=+1.5555555555,Email=a@b.com"
        Aws("route53domains", "register-domain", "--domain-name", "taws.com", "--duration-in-years", "2", "--admin-contact", contact, "--registrant-contact", contact, "--tech-contact", contact)
        Ids("cf") = Aws("cloudfront", "create-distribution", "--origin-domain-name", "taws-views.s3.amazonaws.com", "--query", "Distribution.Id")
        ' Verifies the domain that the mail tests expect in every sender address.
        Aws("ses", "verify-domain-identity", "--domain", "system.crono.example")
        ' Writes Elastic Beanstalk data to the file named by ELASTICBEANSTALK_DATA_FILE. taws-bare
        ' has no PlatformArn, only taws-prod has resources, and platform p3 is used by no
        ' environment. ElasticBeanstalkPlatformsOnePerPlatformInUse therefore expects exactly p1
        ' and p2.
        IO.File.WriteAllText(Environment.GetEnvironmentVariable("ELASTICBEANSTALK_DATA_FILE"), ("{'Applications':[{'ApplicationName':'taws-app'}],'Environments':[" &
            "{'EnvironmentName':'taws-prod','EnvironmentId':'e-1','PlatformArn':'p1'},{'EnvironmentName':'taws-test','EnvironmentId':'e-2','PlatformArn':'p1'}," &
            "{'EnvironmentName':'taws-job','EnvironmentId':'e-3','PlatformArn':'p2'},{'EnvironmentName':'taws-bare','EnvironmentId':'e-4'}]," &
            "'EnvironmentResources':[{'EnvironmentName':'taws-prod','Instances':[{'Id':'i-taws1'},{'Id':'i-taws2'}]}]," &
            "'Platforms':[{'PlatformArn':'p1','PlatformName':'P one'},{'PlatformArn':'p2','PlatformName':'P two'},{'PlatformArn':'p3','PlatformName':'P three'}]}").Replace("'", """"))
        Return True
    End Function

    Private Shared Function Rows(name As String, ParamArray settings As String()) As List(Of DataRow)
        ' Forces the fixture first, so any test using Rows can run alone.
        Assert.True(Setup.Value)
        ' Creates the named view with its settings and runs it with a log that discards output.
        ' The rows come back as a list so callers can index and query them more than once.
        Return Example.Program.Run(Example.Program.Create(name, settings), New EngineContext(IO.TextWriter.Null)).Rows.Cast(Of DataRow).ToList
    End Function

    <Theory>
    <InlineData("Aws$S3Buckets", "", "BucketName", "taws-views")>
    <InlineData("Aws$EC2Instances", "CoreCount,ThreadsPerCore,IamInstanceProfileId,StateName", "InstanceType", "m5.large")>
    <InlineData("Aws$EC2InstancesTypes", "SizeInMiB,SustainedClockSpeedInGhz,NetworkPerformance", "InstanceType", "t3.nano")>
    <InlineData("Aws$EC2SecurityGroups", "", "GroupName", "taws-sg")>
    <InlineData("Aws$EC2Tags", "", "Value", "taws-tag")>
    <InlineData("Aws$EC2Vpcs", "", "CidrBlock", "10.77.0.0/16")>
    <InlineData("Aws$Regions", "", "RegionName", "eu-west-1")>
    <InlineData("Aws$Users", "", "UserName", "taws-user")>
    <InlineData("Aws$Roles", "", "RoleName", "taws-r2")>
    <InlineData("Aws$AccessKeys", "", "UserName", "taws-user")>
    <InlineData("Aws$AttachedRolePolicies", "RoleName", "PolicyName", "taws-p2")>
    <InlineData("Aws$LoadBalancers", "StateName", "LoadBalancerName", "taws-lb2")>
    <InlineData("Aws$Listeners", "CertificateArn", "CertificateArn", "$cert")>
    <InlineData("Aws$HostedZones", "Comment,PrivateZone", "Name", "taws.example.")>
    <InlineData("Aws$HostedZoneRecordSets", "Type,HostedZoneId,DNSName,Value1,Value2,Value3,Value4,Value5,Value6", "Name", "a.taws.example.")>
    <InlineData("Aws$Domains", "", "DomainName", "taws.com")>
    <InlineData("Aws$CloudFrontDistributions", "", "Id", "$cf")>
    <InlineData("Aws$ElasticBeanstalkApplications", "", "ApplicationName", "taws-app")>
    <InlineData("Aws$ElasticBeanstalkEnvironments", "", "EnvironmentName", "taws-bare")>
    <InlineData("Aws$ElasticBeanstalkEnvironmentResources", "InstanceName,LoadBalancerName,AutoScalingGroupName,LaunchConfigurationName", "InstanceName", "i-taws1")>
    <InlineData("Aws$ElasticBeanstalkPlatforms", "", "PlatformName", "P two")>
    Sub ViewsGiveTheirColumnsAndData(name As String, extra As String, column As String, value As String)
        ' The view's rows; ViewsGiveTheirColumnsAndData's t(0) needs at least one row.
        Dim t = Rows(name)
        Dim names As IEnumerable(Of String) = Example.Program.Create(name, {}).PropertyNames
        ' Expected columns are the view's property names followed by the extra names, in that
        ' order, because Assert.Equal compares sequences position by position. An empty extra
        ' string adds none, thanks to RemoveEmptyEntries.
        Assert.Equal(names.Concat(extra.Split(","c, StringSplitOptions.RemoveEmptyEntries)), t(0).Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' A value starting with "$" names a fixture id in Ids; for example "$cert" compares
        ' against the stored certificate ARN.
        Assert.Contains(If(value.StartsWith("$"), Ids(value.Substring(1)), value), t.Select(Function(r) r(column).ToString))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Sub EC2InstancesTypesOnlyUsed(onlyUsed As Boolean)
        Dim types = Rows("Aws$EC2InstancesTypes", "OnlyUsed=" & onlyUsed).Select(Function(r) r("InstanceType").ToString).ToList
        Dim used = Rows("Aws$EC2Instances").Select(Function(r) r("InstanceType").ToString).Distinct.Order.ToList
        ' Either mode must list each instance type once.
        Assert.Equal(types.Count, types.Distinct.Count)
        ' With OnlyUsed the sorted types must equal the distinct sorted types of running
        ' instances. Without it the full catalog is expected: over 1000 entries, containing every
        ' used type.
        If onlyUsed Then Assert.Equal(used, types.Order) Else Assert.True(types.Count > 1000 AndAlso used.All(AddressOf types.Contains))
    End Sub

    <Fact>
    Sub AttachedRolePoliciesOneRowPerRoleAndPolicy()
        ' Only names starting with "taws-" are kept, so other roles or policies in the mock don't
        ' break the exact comparison. Ordering makes the result independent of row order.
        Assert.Equal({"taws-r1 taws-p1", "taws-r1 taws-p2", "taws-r2 taws-p2"}, Rows("Aws$AttachedRolePolicies").Select(Function(r) $"{r("RoleName")} {r("PolicyName")}").Where(Function(s) s.StartsWith("taws-")).Order)
    End Sub

    <Fact>
    Sub HostedZoneRecordSetsValuesAndAliases()
        Dim t = Rows("Aws$HostedZoneRecordSets")
        ' Names come back fully qualified with a trailing dot, and Single fails if the record
        ' appears twice.
        Dim a = t.Single(Function(r) r("Name") = "a.taws.example.")
        Assert.Equal(Enumerable.Range(1, 6).Select(Function(i) $"10.0.0.{i}"), Enumerable.Range(1, 6).Select(Function(i) a($"Value{i}").ToString))
        Dim w = t.Single(Function(r) r("Name") = "w.taws.example.")
        ' The trailing dot of DNSName is trimmed before comparing; the alias record's Value1 must
        ' be empty.
        Assert.Equal({"A", "Z35SXDOTRQ7X7K", "lb.example.com", ""}, {w("Type").ToString, w("HostedZoneId").ToString, w("DNSName").ToString.TrimEnd("."c), w("Value1").ToString})
    End Sub

    <Fact>
    Sub ListenersOfAllLoadBalancersWithFirstCertificate()
        ' Keeps only the two fixture load balancers and orders them by ARN, which relies on
        ' taws-lb1's ARN sorting before taws-lb2's.
        Dim t = Rows("Aws$Listeners").Where(Function(r) r("LoadBalancerArn").ToString.Contains("/taws-lb")).OrderBy(Function(r) r("LoadBalancerArn")).ToList
        Assert.Equal({Ids("taws-lb1"), Ids("taws-lb2")}, t.Select(Function(r) r("LoadBalancerArn").ToString))
        Assert.Equal({Ids("cert"), ""}, t.Select(Function(r) r("CertificateArn").ToString))
    End Sub

    <Fact>
    Sub ElasticBeanstalkPlatformsOnePerPlatformInUse()
        Assert.Equal({"p1", "p2"}, Rows("Aws$ElasticBeanstalkPlatforms").Select(Function(r) r("PlatformArn").ToString))
    End Sub

    <Fact>
    Sub CopyFileFromS3ToS3Action()
        S3.PutBucketAsync("taws-copy").Wait()
        Put("taws-copy", "a.txt", "copied")
        Dim log As New IO.StringWriter
        Example.Program.Run(Example.Program.Create("CopyFileFromS3ToS3Action", {"Bucket=taws-copy", "SourcePath=a.txt", "TargetPath=b/c.txt"}), New EngineContext(log))
        Assert.Equal("copied", Text.Encoding.UTF8.GetString("s3://taws-copy.us-east-1/b/c.txt".ToFileLocation().ReadAllBytes))
        ' The action's description with the target path must appear in the engine log.
        Assert.Contains("Copy to S3 (b/c.txt)", log.ToString)
    End Sub

    <Fact>
    Sub S3BucketAndLocations()
        S3.PutBucketAsync("taws-loc").Wait()
        Put("taws-loc", "d/e/f.txt", "deep") : Put("taws-loc", "d/g.txt", "g") : Put("taws-loc", "top.txt", "top")
        ' Three objects give a nested folder (d/e), a shallower one (d) and a top-level file.
        Dim bucket As New AmazonS3Bucket(New Uri("s3://taws-loc.us-east-1/"))
        Dim f = "s3://taws-loc.us-east-1/d/e/f.txt".ToFileLocation()
        Assert.Equal("deep", Text.Encoding.UTF8.GetString(f.ReadAllBytes))
        ' The same bucket is also reachable through its https virtual-hosted address.
        Assert.Equal("g", Text.Encoding.UTF8.GetString("https://taws-loc.s3.us-east-1.amazonaws.com/d/g.txt".ToFileLocation().ReadAllBytes))
        ' Parent of d/e/f.txt is d/e. Its parent is d, whose own parent is Nothing, as is a
        ' top-level file's parent.
        Dim dir = f.ParentDirectory
        Assert.Equal("s3://taws-loc.us-east-1/d", dir.ParentDirectory.Localizator)
        Assert.Null(dir.ParentDirectory.ParentDirectory)
        Assert.Null(bucket.CreateFileLocation("/top.txt").ParentDirectory)
        Assert.True(f.Exists AndAlso dir.Exists AndAlso bucket.FileExists("top.txt"))
        f.Delete()
        ' Folders exist only through the keys under them, so deleting the only file in d/e also
        ' makes d/e report missing.
        Assert.False(f.Exists OrElse dir.Exists)
        ' Deleting folder d removes d/g.txt, the remaining key under it.
        Call "s3://taws-loc.us-east-1/d".ToDirectoryLocation().Delete()
        bucket.Delete("top.txt")
        Assert.False(bucket.FileExists("d/g.txt") OrElse bucket.FileExists("top.txt"))
    End Sub

    ''' <summary>
    ''' Reads the mock's recorded SES sends: the array under ses/kind in its data.json. "Message"
    ''' holds simple sends and "RawMessage" holds raw MIME sends.
    ''' </summary>
    Private Shared Function Sent(kind As String) As List(Of JsonElement)
        Using http As New Net.Http.HttpClient
            Return JsonDocument.Parse(http.GetStringAsync(Url & "/moto-api/data.json").Result).RootElement.GetProperty("ses").GetProperty(kind).EnumerateArray.ToList
        End Using
    End Function

    <Fact>
    Sub SendEmailWithAndWithoutAttachments()
        Assert.True(Setup.Value)
        Dim plain As New MailMessage("me@a.example", "to@b.example", "taws plain", "plain body")
        plain.ReplyToList.Add(New MailAddress("reply@a.example", "Taws Reply"))
        ' A message without attachments is expected to go out as a simple send.
        Statics.SystemMail.SendEmail(plain)
        Dim m = Sent("Message").Single(Function(x) x.GetProperty("subject").GetString = "taws plain")
        ' The expected source is the reply-to display name with an address on the verified system
        ' domain, not the message's own sender.
        Assert.Matches("^Taws Reply <.+@system\.crono\.example>$", m.GetProperty("source").GetString)
        Assert.Equal("plain body", m.GetProperty("body").GetString.Trim)
        Dim withFile As New MailMessage(New MailAddress("me@a.example", "Taws From"), New MailAddress("to@b.example")) With {.Subject = "taws raw", .Body = "raw body"}
        withFile.Attachments.Add(New Attachment(New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("attached text")), "att.txt"))
        ' A message with an attachment is expected to go out raw.
        Statics.SystemMail.SendEmail(withFile)
        Dim raw = Sent("RawMessage").Select(Function(x) MimeKit.MimeMessage.Load(New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(x.GetProperty("raw_data").GetString)))).Single(Function(x) x.Subject = "taws raw")
        ' The raw send moves the original sender address into Reply-To. It keeps the sender's
        ' display name but uses the system domain.
        Assert.Equal("me@a.example", raw.ReplyTo.Mailboxes.Single.Address)
        Assert.Matches("^""Taws From"" <.+@system\.crono\.example>$", raw.From.ToString)
        Dim file = DirectCast(raw.Attachments.Single, MimeKit.MimePart)
        Dim content As New IO.MemoryStream
        file.Content.DecodeTo(content)
        Assert.Equal(("att.txt", "attached text"), (file.FileName, Text.Encoding.UTF8.GetString(content.ToArray)))
    End Sub

    <Fact>
    Sub DefaultFromAddressFallbacks()
        Dim pair = Function(a As MailAddress) (a.Address, a.DisplayName)
        ' An empty address and no name give the built-in default pair; an explicit address and
        ' name pass through unchanged.
        Assert.Equal(("no-replay@system.crono.example", "Crono"), pair(SystemMail.DefaultFromAddress("", Nothing)))
        Assert.Equal(("a@b.example", "X"), pair(SystemMail.DefaultFromAddress("a@b.example", "X")))
        ' MAIL_FROM_ADDRESS supplies the address when only a name is given. It is cleared in
        ' Finally so later tests in the same process see the default again.
        Environment.SetEnvironmentVariable("MAIL_FROM_ADDRESS", "cfg@b.example")
        Try
            Assert.Equal(("cfg@b.example", "Y"), pair(SystemMail.DefaultFromAddress("Y")))
        Finally
            Environment.SetEnvironmentVariable("MAIL_FROM_ADDRESS", Nothing)
        End Try
        Assert.Equal(("no-replay@system.crono.example", "Crono"), pair(SystemMail.DefaultFromAddress()))
    End Sub

    <Fact>
    Sub TrySendMessageCronoSendsNothingUnderTests()
        Assert.True(Setup.Value)
        ' Counts both kinds of send, so any mail sent by the call under test would change the
        ' total.
        Dim count = Function() Sent("Message").Count + Sent("RawMessage").Count
        Dim before = count()
        Statics.SystemMail.TrySendMessageCrono("taws crono", "body", New InvalidOperationException("boom"))
        Assert.Null(SystemMail.AdminMail)
        ' Under tests no admin address is set and nothing is sent, even with an exception passed
        ' in.
        Assert.Equal(before, count())
    End Sub
End Class
