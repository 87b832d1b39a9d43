Namespace Amazon.Placeholder
    Friend Module Placeholder
    End Module
End Namespace
