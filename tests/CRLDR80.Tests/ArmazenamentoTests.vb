Imports CRLib80

Public Class ArmazenamentoTests
    Inherits Banco

    <Fact>
    Public Sub ContaAsRegrasDoBanco()
        Inicializa()
        Assert.Equal(0, Editor.CR_CalcNroRegs())
        SalvaRegra("R1", "{VAR %A, }" & vbCrLf, "A = 1")
        Assert.Equal(1, Editor.CR_CalcNroRegs())
    End Sub

End Class
