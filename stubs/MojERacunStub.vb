' Stand-in for the MojERacun service (placeholder until its stand-in is written).
Public Class MojERacunStub
    Public Function Handle(request As StubRequest) As StubResponse
        Return StubResponse.Text(404, "not implemented: " & request.Path)
    End Function
End Class
