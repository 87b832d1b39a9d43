Imports Amazon.ElasticLoadBalancingV2
Imports Amazon.ElasticLoadBalancingV2.Model

''' <summary>
''' Load balancers and listeners (ELB v2), each followed across pages by NextMarker.
''' </summary>
Public Class ELBClient
    Public ReadOnly Property Client As AmazonElasticLoadBalancingV2Client

    Friend Sub New(client As AmazonClient)
        ' The SDK client takes its credentials and region from the shared AmazonClient.
        _Client = New AmazonElasticLoadBalancingV2Client(client.Credentials, client.Region)
    End Sub

    Function LoadBalancers() As List(Of LoadBalancer)
        Dim ret As New List(Of LoadBalancer)
        Dim request As New DescribeLoadBalancersRequest
        ' Do...Loop While always sends the first request. Each response's NextMarker is copied
        ' into the request, and the loop stops when it comes back Nothing. A missing list counts
        ' as empty.
        Do
            Dim resp = Client.DescribeLoadBalancersAsync(request).SyncResult
            ret.AddRange(resp.LoadBalancers.EmptyIfNull)
            request.Marker = resp.NextMarker
        Loop While request.Marker IsNot Nothing
        Return ret
    End Function

    Function Listeners(loadBalancer As LoadBalancer) As List(Of Listener)
        Dim ret As New List(Of Listener)
        ' Listeners are asked for one balancer at a time, by its ARN.
        Dim request As New DescribeListenersRequest With {.LoadBalancerArn = loadBalancer.LoadBalancerArn}
        Do
            Dim resp = Client.DescribeListenersAsync(request).SyncResult
            ret.AddRange(resp.Listeners.EmptyIfNull)
            request.Marker = resp.NextMarker
        Loop While request.Marker IsNot Nothing
        Return ret
    End Function

    ''' <summary>
    ''' The listeners of every load balancer.
    ''' </summary>
    Function AllListeners() As List(Of Listener)
        ' All balancers are loaded first. Then each gets its own Listeners call, with its own
        ' paging.
        Return LoadBalancers().SelectMany(Function(lb) Listeners(lb)).ToList
    End Function
End Class
