' Lists the AWS EC2 regions through DescribeRegions; PropertyNames tells the base class to use
' each Region's RegionName and Endpoint.
Imports Amazon.EC2.Model
Imports Sydadex.Sql

<NameAttribute("Aws$Regions")>
Public Class RegionsSydadexView
    Inherits AwsSydadexView(Of Region)

    Public Overrides Sub FillRows(ByVal context As ISharedContext)
        AddRows(Client.EC2.DescribeRegions())
    End Sub

    Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
        Get
            Return {"RegionName", "Endpoint"}
        End Get
    End Property
End Class
