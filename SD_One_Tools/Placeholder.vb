Namespace Placeholder
    Friend Module P
    End Module
End Namespace
