' Stand-in for the Microsoft.Vsa assembly, which no registry serves and Mono lacks: only the two
' members of IVsaSite that JalbeNix._Startup calls. The host that loads the macros implements it.
Namespace Microsoft.Vsa
    Public Interface IVsaSite
        Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object
        Function GetGlobalInstance(ByVal name As String) As Object
    End Interface
End Namespace
