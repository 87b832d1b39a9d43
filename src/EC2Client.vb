' Wraps an EC2 SDK client made from the AmazonClient's credentials and region and returns describe
' results as lists. Most methods send one request and read a single response.
' DescribeInstanceTypes instead pages through its results, feeding each response's NextToken into
' the next request.
Imports Sydadex.Sql

Public Class EC2Client
    Public ReadOnly Property Client As Amazon.EC2.AmazonEC2Client

    Sub New(client As AmazonClient)
        _Client = New Amazon.EC2.AmazonEC2Client(client.Credentials, client.Region)
    End Sub

    Function DescribeInstances() As List(Of Amazon.EC2.Model.Instance)
        Dim request As New Amazon.EC2.Model.DescribeInstancesRequest
        ' Instances come grouped under reservations, so SelectMany flattens every reservation's
        ' instances into one list.
        Return Client.DescribeInstancesAsync(request).SyncResult.Reservations.EmptyIfNull.SelectMany(Function(r) r.Instances).ToList
    End Function

    Function DescribeTags() As List(Of Amazon.EC2.Model.TagDescription)
        Dim request As New Amazon.EC2.Model.DescribeTagsRequest
        Dim resp = Client.DescribeTagsAsync(request).SyncResult
        Return resp.Tags.EmptyIfNull.ToList
    End Function


    Function DescribeVpcs() As List(Of Amazon.EC2.Model.Vpc)
        Dim request As New Amazon.EC2.Model.DescribeVpcsRequest
        Dim resp = Client.DescribeVpcsAsync(request).SyncResult
        Return resp.Vpcs.EmptyIfNull.ToList
    End Function

    Function DescribeSecurityGroups() As List(Of Amazon.EC2.Model.SecurityGroup)
        Dim request As New Amazon.EC2.Model.DescribeSecurityGroupsRequest
        Dim resp = Client.DescribeSecurityGroupsAsync(request).SyncResult
        Return resp.SecurityGroups.EmptyIfNull.ToList
    End Function

    Function DescribeRegions() As List(Of Amazon.EC2.Model.Region)
        Dim request As New Amazon.EC2.Model.DescribeRegionsRequest
        Dim resp = Client.DescribeRegionsAsync(request).SyncResult
        Return resp.Regions.EmptyIfNull.ToList
    End Function

    Function DescribeInstanceTypes() As List(Of Amazon.EC2.Model.InstanceTypeInfo)
        Dim ret As New List(Of Amazon.EC2.Model.InstanceTypeInfo)
        ' Declared without a type, so NextToken is Object. It starts as Nothing so the first
        ' request asks for the first page.
        Dim NextToken = Nothing
        Do
            Dim request As New Amazon.EC2.Model.DescribeInstanceTypesRequest With {.NextToken = NextToken}
            Dim resp = Client.DescribeInstanceTypesAsync(request).SyncResult
            ret.AddRange(resp.InstanceTypes)
            NextToken = resp.NextToken
        Loop While NextToken IsNot Nothing
        Return ret
    End Function


End Class
