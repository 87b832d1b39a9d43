' Holds one Amazon credential set: a name, access and secret keys, and an anonymous-access flag.
Imports Sydadex.Common

Public Class AmazonKey
    Implements IAmazonKey

    Public Property UseAnonymousAccess As Boolean Implements IAmazonKey.UseAnonymousAccess
    Public Property Name As String Implements IAmazonKey.Name
    Public Property AccessKey As String Implements IAmazonKey.AccessKey
    Public Property SecretKey As String Implements IAmazonKey.SecretKey

End Class
