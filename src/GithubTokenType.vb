Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Sql

''' <summary>
''' Chooses how GitHub access is authenticated, through an OAuth connection or a personal access
''' token.
''' </summary>
Public Enum GithubTokenType
    <Description(GetType(Literals), NameOf(Literals.ConnectionWithGithubOAuthBetweenParentheses))> OAuth
    <Description(GetType(Literals), NameOf(Literals.PersonalAccessToken))> AccessToken
End Enum
