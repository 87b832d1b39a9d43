' Enumerates the Route 53 hosted zones and the record sets in each, one row per record set.
' Alias-target fields and up to six record values are flattened into separate columns.
Imports Amazon.Route53.Model
Imports Sydadex.Sql

<NameAttribute("Aws$HostedZoneRecordSets")>
Public Class HostedZoneRecordSetsSydadexView : Inherits AwsSydadexView(Of ResourceRecordSet)

	Public Overrides Sub FillRows(context As ISharedContext)
		Dim cli = Client.Route53Client
		For Each Zona In cli.ListHostedZones()
			For Each rr In cli.ListResourceRecordSets(Zona)
				' EmptyIfNull lets a record set with no ResourceRecords list still produce a row,
				' with every ValueN null.
				Dim values = rr.ResourceRecords.EmptyIfNull.Select(Function(r) r.Value).ToList
				' Values past the sixth are dropped: a record with two values fills Value1 and
				' Value2 and leaves Value3 through Value6 null.
				AddRow(rr,
					   KeyValue("Type", rr.Type),
					   KeyValue("HostedZoneId", rr.AliasTarget?.HostedZoneId),
					   KeyValue("DNSName", rr.AliasTarget?.DNSName),
					   KeyValue("Value1", values.FirstOrDefault),
					   KeyValue("Value2", values.Skip(1).FirstOrDefault),
					   KeyValue("Value3", values.Skip(2).FirstOrDefault),
					   KeyValue("Value4", values.Skip(3).FirstOrDefault),
					   KeyValue("Value5", values.Skip(4).FirstOrDefault),
					   KeyValue("Value6", values.Skip(5).FirstOrDefault))
			Next
		Next
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"Name", "SetIdentifier", "TTL", "Weight", "Region", "GeoLocation", "Failover", "MultiValueAnswer", "HealthCheckId", "TrafficPolicyInstanceId"}
		End Get
	End Property
End Class
