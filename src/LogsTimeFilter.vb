Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Sql

''' <summary>
''' Time window for listing logs: everything, the current week, or the last 30 or 60 days.
''' </summary>
Public Enum LogsTimeFilter
    <Description(GetType(Literals), NameOf(Literals.All))> All
    <Description(GetType(Literals), NameOf(Literals.ThisWeek))> ThisWeek
    <Description(GetType(Literals), NameOf(Literals.Last30Days))> Last30Days
    <Description(GetType(Literals), NameOf(Literals.Last60Days))> Last60Days
End Enum
