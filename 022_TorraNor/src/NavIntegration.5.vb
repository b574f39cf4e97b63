Partial Module NavIntegration
End Module
