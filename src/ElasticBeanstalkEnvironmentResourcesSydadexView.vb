' Walks the Elastic Beanstalk environments and fetches a resource description for each one. It
' emits one row per environment naming its first instance, load balancer, auto-scaling group and
' launch configuration.
Imports Amazon.ElasticBeanstalk.Model
Imports Sydadex.Sql

<NameAttribute("Aws$ElasticBeanstalkEnvironmentResources")>
Public Class ElasticBeanstalkEnvironmentResourcesSydadexView : Inherits AwsSydadexView(Of EnvironmentResourceDescription)

	Public Overrides Sub FillRows(context As ISharedContext)
		Dim EB = Client.ElasticBeanstalk
		For Each Env In EB.ListApplicationEnvironments()
			' One extra call per environment, so the number of rows equals the number of
			' environments.
			Dim Resources = EB.EnvironmentResources(Env)
			' Only the first element of each resource list is shown, so in an environment with two
			' instances the second never appears.
			AddRow(Resources,
			KeyValue("InstanceName", Resources.Instances?.FirstOrDefault?.Id),
			KeyValue("LoadBalancerName", Resources.LoadBalancers?.FirstOrDefault?.Name),
			KeyValue("AutoScalingGroupName", Resources.AutoScalingGroups?.FirstOrDefault?.Name),
			KeyValue("LaunchConfigurationName", Resources.LaunchConfigurations?.FirstOrDefault?.Name)
)
		Next
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"EnvironmentName"}
		End Get
	End Property
End Class
