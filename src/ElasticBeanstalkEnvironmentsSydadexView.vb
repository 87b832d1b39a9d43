' Publishes the Elastic Beanstalk environments as rows, from the same ListApplicationEnvironments
' call that the resources and platforms views iterate.
Imports Amazon.ElasticBeanstalk.Model
Imports Sydadex.Sql

<NameAttribute("Aws$ElasticBeanstalkEnvironments")>
Public Class ElasticBeanstalkEnvironmentsSydadexView : Inherits AwsSydadexView(Of EnvironmentDescription)

	Public Overrides Sub FillRows(context As ISharedContext)
		Dim eb = Client.ElasticBeanstalk
		AddRows(eb.ListApplicationEnvironments)
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			' Twelve columns covering the identity, endpoint, status, health, timestamps and
			' platform of each environment.
			Return {"ApplicationName", "EnvironmentName", "EnvironmentId", "EnvironmentArn", "Description", "EndpointURL", "CNAME", "Status", "HealthStatus", "DateCreated", "DateUpdated", "PlatformArn"}
		End Get
	End Property
End Class
