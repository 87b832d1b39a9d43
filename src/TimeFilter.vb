Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Sql

''' <summary>
''' Date-range filter covering all time, today, yesterday, this or the previous week, and this or
''' the previous month, where each value has a label from Literals and an icon from Images16.
''' </summary>
Public Enum TimeFilter
    <Description(GetType(Literals), NameOf(Literals.All)), Image(Images16.Calendar)> All
    <Description(GetType(Literals), NameOf(Literals.Today)), Image(Images16.Day)> Today
    ''' <summary>
    ''' Shares the Day icon with Today, so only the label tells them apart.
    ''' </summary>
    <Description(GetType(Literals), NameOf(Literals.Yesterday)), Image(Images16.Day)> Yesterday
    <Description(GetType(Literals), NameOf(Literals.ThisWeek)), Image(Images16.Week)> ThisWeek
    ''' <summary>
    ''' Shares the Week icon with ThisWeek, and the two month values likewise share Month.
    ''' </summary>
    <Description(GetType(Literals), NameOf(Literals.PreviousWeek)), Image(Images16.Week)> PreviousWeek
    <Description(GetType(Literals), NameOf(Literals.ThisMonth)), Image(Images16.Month)> ThisMonth
    <Description(GetType(Literals), NameOf(Literals.PreviousMonth)), Image(Images16.Month)> PreviousMonth
End Enum
