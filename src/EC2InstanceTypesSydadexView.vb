' Lists EC2 instance types, by default only the types used by instances that DescribeInstances
' returns. Nested memory, processor and network details are flattened into extra named values on
' each row.
Imports Amazon.EC2
Imports Amazon.EC2.Model
Imports Sydadex.Sql

<NameAttribute("Aws$EC2InstancesTypes")>
Public Class EC2InstanceTypesSydadexView : Inherits AwsSydadexView(Of InstanceTypeInfo)

	Public Sub New()
		' Filtering is on by default, so the full catalogue of types appears only when a caller
		' sets OnlyUsed to False before FillRows runs.
		OnlyUsed = True
	End Sub

	Public Property OnlyUsed As Boolean

	Public Overrides Sub FillRows(context As ISharedContext)
		Dim Ec2 As EC2Client = Client.EC2

		Dim Items = Ec2.DescribeInstanceTypes
		If OnlyUsed Then
			Dim usados = Ec2.DescribeInstances()
			' Distinct collapses repeats, so ten instances spread over two types give a
			' two-element array to match against.
			Dim usadosTipos = usados.Select(Function(i) i.InstanceType).Distinct.ToArray
			Items = Items.Where(Function(t) t.InstanceType.IsIn(usadosTipos)).ToList
		End If
		For Each Item In Items
			' The null-conditional operators leave a value null when a type lacks that info block,
			' instead of throwing.
			AddRow(Item,
				  KeyValue("SizeInMiB", Item.MemoryInfo?.SizeInMiB),
				  KeyValue("SustainedClockSpeedInGhz", Item.ProcessorInfo?.SustainedClockSpeedInGhz),
				  KeyValue("NetworkPerformance", Item.NetworkInfo?.NetworkPerformance))
		Next
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"InstanceType", "AutoRecoverySupported", "CurrentGeneration", "DedicatedHostsSupported", "FreeTierEligible", "InstanceStorageSupported"}
		End Get
	End Property

End Class
