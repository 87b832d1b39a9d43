Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Sql

''' <summary>
''' Chooses whether logs list every repetition of an entry or only the last one.
''' </summary>
Public Enum LogsViewMode
    <Description(GetType(Literals), NameOf(Literals.AllRepetitions))> All
    <Description(GetType(Literals), NameOf(Literals.OnlyTheLast))> Last
End Enum
