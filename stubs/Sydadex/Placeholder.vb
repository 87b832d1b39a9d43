Namespace Sydadex.Common
    Friend Module Placeholder
    End Module
End Namespace
