' Exposes Elastic Beanstalk applications as rows, one per description that DescribeApplications
' returns, limited to the five properties listed below.
Imports Amazon.ElasticBeanstalk.Model
Imports Sydadex.Sql

<NameAttribute("Aws$ElasticBeanstalkApplications")>
Public Class AwsElasticBeanstalkApplicationsSydadexView : Inherits AwsSydadexView(Of ApplicationDescription)

	Public Overrides Sub FillRows(context As ISharedContext)
		AddRows(Client.ElasticBeanstalk.DescribeApplications)
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			' Replaces the inherited column list, so the remaining members of
			' ApplicationDescription are left out of the view.
			Return {"ApplicationName", "Description", "ApplicationArn", "DateCreated", "DateUpdated"}
		End Get
	End Property
End Class
