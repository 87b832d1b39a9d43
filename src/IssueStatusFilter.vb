Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Sql

''' <summary>
''' Filter for issue status (open, closed or all), where each value carries a label from Literals
''' and an icon from Images32.
''' </summary>
Public Enum IssueStatusFilter
	<Description(GetType(Literals), NameOf(Literals.OpenFemalePlural)), Image(Images32.CircleIssue)> Open
	<Description(GetType(Literals), NameOf(Literals.ClosedFemalePlural)), Image(Images32.CircleIssueSolved)> Closed
	<Description(GetType(Literals), NameOf(Literals.AllFemale)), Image(Images32.Issues)> All
End Enum
