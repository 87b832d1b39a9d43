' Describes only the platforms that existing environments run on, rather than the whole platform
' catalogue, giving one row per distinct platform ARN.
Imports Amazon.ElasticBeanstalk.Model
Imports Sydadex.Sql

<NameAttribute("Aws$ElasticBeanstalkPlatforms")>
Public Class ElasticBeanstalkPlatformsSydadexView : Inherits AwsSydadexView(Of PlatformDescription)

	Public Overrides Sub FillRows(context As ISharedContext)
		Dim eb = Client.ElasticBeanstalk
		' Distinct and SkipNulls run on the ARNs before any DescribePlatform call, so three
		' environments sharing one platform cost a single call.
		Dim platforms = eb.ListApplicationEnvironments.Select(Function(env) env.PlatformArn).Distinct.SkipNulls.ToList.Select(Function(p) eb.DescribePlatform(p)).ToList
		AddRows(platforms)
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"PlatformArn", "PlatformName", "PlatformCategory", "PlatformLifecycleState", "PlatformStatus", "SolutionStackName", "Description", "Maintainer", "OperatingSystemName", "OperatingSystemVersion", "PlatformBranchLifecycleState", "PlatformBranchName", "PlatformOwner", "PlatformVersion", "DateCreated", "DateUpdated"}
		End Get
	End Property
End Class
