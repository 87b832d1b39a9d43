''' <summary>
''' Distinguishes the two kinds of dedication entry: comments and commits.
''' </summary>
Public Enum DedicationType
    Comment
    Commit
End Enum
