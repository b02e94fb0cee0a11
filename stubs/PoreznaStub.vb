' Stand-in for the Porezna service (placeholder until its stand-in is written).
Public Class PoreznaStub
    Public Function Handle(request As StubRequest) As StubResponse
        Return StubResponse.Text(404, "not implemented: " & request.Path)
    End Function
End Class
