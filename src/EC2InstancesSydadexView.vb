' Emits one row per EC2 instance. CPU options, instance profile and state are lifted out of nested
' objects into flat named values beside the eleven listed properties.
Imports Amazon.EC2.Model
Imports Sydadex.Sql

<NameAttribute("Aws$EC2Instances")>
Public Class EC2InstancesSydadexView : Inherits AwsSydadexView(Of Instance)

	Public Overrides Sub FillRows(context As ISharedContext)
		For Each Item In Client.EC2.DescribeInstances()
			' Each ?. guards a missing nested object, so an instance with no CPU options or
			' profile still yields a row with those values null.
			AddRow(Item,
				   KeyValue("CoreCount", Item.CpuOptions?.CoreCount),
				   KeyValue("ThreadsPerCore", Item.CpuOptions?.ThreadsPerCore),
				   KeyValue("IamInstanceProfileId", Item.IamInstanceProfile?.Id),
				   KeyValue("StateName", Item.State?.Name?.Value))
		Next
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"InstanceId", "Architecture", "VpcId", "CurrentInstanceBootMode", "ImageId", "InstanceType", "LaunchTime", "PublicDnsName", "PublicIpAddress", "RootDeviceType", "SubnetId"}
		End Get
	End Property

End Class
