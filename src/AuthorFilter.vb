Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Sql

''' <summary>
''' Filter for whether entries shown are only the user's own or the whole team's.
''' </summary>
Public Enum AuthorFilter
    <Description(GetType(Literals), NameOf(Literals.OnlyMe))> OwnDedication
    <Description(GetType(Literals), NameOf(Literals.AllTheTeam))> All
End Enum
