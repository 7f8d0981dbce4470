Module Scenarios
End Module
