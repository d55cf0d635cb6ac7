Imports System.Windows.Forms

Public Class ListagemTests
    Inherits Banco

    Public Sub New()
        Inicializa()
        ' Each test starts from rule R1 already saved and translated: a header declaring QTD and a
        ' three-line SE block. The translation must return 0, so the listing tests always have
        ' object code to show.
        SalvaRegra("R1", "{VAR %QTD, }" & vbCrLf, "SE QTD = 1" & vbCrLf & "QTD = 10" & vbCrLf & "FIM" & vbCrLf)
        Assert.Equal(0S, Editor.CR_Traduz())
    End Sub

    ''' <summary>
    ''' Finds the open listing window. SingleOrDefault gives Nothing when none is open and throws
    ''' when two are open, so every test that opens one must leave it closed.
    ''' </summary>
    Private Shared Function Listagem() As fCodObj
        Return Application.OpenForms.OfType(Of fCodObj)().SingleOrDefault()
    End Function

    Private Function AbreListagem() As fCodObj
        ' CR_ShowAssembly opens nothing unless this switch is on, as
        ' NadaAbreComOInterruptorDesligado shows.
        Editor.CR_iRSDLigado = True
        Editor.CR_ShowAssembly("R1")
        Return Listagem()
    End Function

    <Fact>
    Public Sub MostraOCodigoObjetoNaJanela()
        Dim janela As fCodObj = AbreListagem()
        ' The caption is the rule code. Each listed row holds the five-digit line number, the
        ' opcode, the operand fields, the constant and the jump target, then ";" with the
        ' disassembled text and the source line.
        Assert.Equal("R1", janela.Text)
        Assert.Equal({
            "00001  7010  0, 1, 0, 0, QTD, 0         ;DCLVAR QTD Tipo: Num  L=0",
            "00002  1201  0, 0, 0, 0, , 0            ;MOVE VAR(0).Num -> ACM.Num  L=0",
            "00003  2141  0, 0, 0, 0, 1, 5           ;EQL  Const.Num(1), 5  L=0",
            "00004  1611  0, 0, 0, 0, 10, 0          ;MOVE Const. Num(10) -> VAR(0).Num  L=2",
            "00005  9030  0, 0, 0, 0, , 0            ;STOP  L=5"}, janela.List1.Items.Cast(Of String)())

        ' Clicking OK must close the window so that Listagem finds none.
        janela.cmdOK.PerformClick()
        Assert.Null(Listagem())
    End Sub

    <Fact>
    Public Sub NadaAbreComOInterruptorDesligado()
        ' Relies on the switch being off after the constructor, because this test never sets it.
        Editor.CR_ShowAssembly("R1")
        Assert.Null(Listagem())
    End Sub

    <Fact>
    Public Sub TraduzirFechaAListagemAberta()
        Assert.NotNull(AbreListagem())
        ' A new translation must close a listing that is still open, since the code it shows is
        ' replaced.
        Assert.Equal(0S, Editor.CR_Traduz())
        Assert.Null(Listagem())
    End Sub

    <Fact>
    Public Sub RedimensionarAjustaALista()
        Dim janela As fCodObj = AbreListagem()
        ' The form keeps a minimum width, so asking for 3000 yields 7965.
        janela.Width = 3000
        Assert.Equal(7965, janela.Width)
        ' After a resize the list fills the scaled width, and the OK button sits 45 below the list
        ' and 1140 in from the right edge.
        janela.ClientSize = New Drawing.Size(700, 400)
        Assert.Equal(janela.ScaleWidth, janela.List1.Width)
        Assert.Equal(janela.List1.Height + 45, janela.cmdOK.Top)
        Assert.Equal(janela.ScaleWidth - 1140, janela.cmdOK.Left)
        janela.Close()
    End Sub

    ''' <summary>
    ''' Each row disassembles one instruction family with R_fDesmonta, giving the text that follows
    ''' ";" in the listing. For CALL with o1 = -1, the function named by o2 is shown in parentheses,
    ''' so 7 shows SOMA and 100 shows fInt@PLISTA.
    ''' </summary>
    <Theory>
    <InlineData(1611, 0, 0, 0, 0, "10", 0, "MOVE Const. Num(10) -> VAR(0).Num")>
    <InlineData(1221, 2, 100, 1, 0, "", 0, "MOVE VAR(2).Num -> RUB(100).Valor")>
    <InlineData(1341, 100, 0, 3, 0, "", 0, "MOVE RUB(100).Ref -> RG(3).Num")>
    <InlineData(2140, 0, 0, 0, 0, "01/02/2020", 8, "EQL  Const.Data(01/02/2020), 8")>
    <InlineData(2302, 1, 0, 0, 0, "", 9, "LES  VAR(1).Str, 9")>
    <InlineData(3306, 0, 0, 0, 0, "2", 0, "MUL  ACM.Num * Const.Num(2)")>
    <InlineData(4402, 4, 0, 0, 0, "", 0, "PUSH RG(4).Str")>
    <InlineData(4201, 100, 0, 0, 0, "", 0, "PUSH RUB(100).Ref")>
    <InlineData(5010, -1, 7, 0, 0, "", 0, "CALL 7  (SOMA)")>
    <InlineData(5010, -1, 100, 0, 0, "", 0, "CALL 100  (fInt@PLISTA)")>
    <InlineData(6010, 0, 0, 0, 0, "", 12, "JUMP 12")>
    <InlineData(6020, 0, 0, 0, 0, "OUTRA", 0, "GOSUB OUTRA")>
    <InlineData(6030, 0, 0, 0, 0, "", 0, "RETURN")>
    <InlineData(7010, 3, 2, 0, 0, "NOME", 0, "DCLVAR NOME Tipo: Str")>
    <InlineData(8010, 1, 0, 0, 0, "PRONTO", 0, "SMSG PRONTO,Interrompe")>
    <InlineData(9030, 0, 0, 0, 0, "", 0, "STOP")>
    <InlineData(9040, 0, 0, 0, 0, "", 0, "BRAKE")>
    Public Sub DesmontaCadaFamiliaDeInstrucoes(ByVal codOp As Short, ByVal o1 As Short, ByVal o2 As Short, ByVal a1 As Short, ByVal a2 As Short, ByVal constante As String, ByVal desvio As Short, ByVal texto As String)
        Assert.Equal(texto, R_Semant.R_fDesmonta(codOp, o1, o2, a1, a2, constante, desvio))
    End Sub

End Class
