' Stand-in for the Fina service (placeholder until its stand-in is written).
Public Class FinaStub
    Public Function Handle(request As StubRequest) As StubResponse
        Return StubResponse.Text(404, "not implemented: " & request.Path)
    End Function
End Class
