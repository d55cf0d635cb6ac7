Imports CRLib80
Imports MySqlConnector

Public Class TraducaoTests
    Inherits Banco

    ''' <summary>
    ''' QTD, TOT, DT and NOME get variable indexes 0 to 3, in the order the DCLVAR rows show.
    ''' Rubrics 100 and 200 are declared in the header but get no DCLVAR row.
    ''' </summary>
    Private Const HEADER As String = "{VAR %QTD, %TOT, !DT, $NOME, RUB #100V, #200R, }"

    Public Sub New()
        ' These rows let rubric 100 (named OUTRA), internal register RI05 and user field 7 resolve
        ' during translation. The names absent from them, RI99 and 999, fail with errors 66 and
        ' 93.
        Sql("INSERT INTO RUBRICA VALUES ('000', 100, 'OUTRA')")
        Sql("INSERT INTO REGINTERNO VALUES ('RI05', 1)")
        Sql("INSERT INTO ESTRUT_CAMPO_USUARIO VALUES (7, 2, 10)")
        Inicializa()
    End Sub

    Private Function Traduz(ByVal fonte As String, Optional ByVal header As String = HEADER, Optional ByVal tipo As Short = 0) As Short
        Editor.CR_aCodRegra = "R1"
        Editor.CR_aTipo = tipo
        Editor.CR_aHeader = header
        ' Lets sources be written with vbLf only. The rule type picks the closing instruction: 0
        ' ends with 9030 STOP and 1 ends with 6030 RETURN. CR_Traduz returns 0 on success and -1
        ' on failure.
        Editor.CR_aFonte = fonte.Replace(vbLf, vbCrLf)
        Return Editor.CR_Traduz()
    End Function

    ''' <summary>The rule's object code, one "line op o1 o2 a1 a2 const desvio L=source" a row.</summary>
    Private Shared Function Codigo(Optional ByVal desde As Integer = 1) As List(Of String)
        Dim linhas As New List(Of String)
        ' Opens a fresh connection on each call, so it reads whatever the last translation stored.
        ' An empty Constante leaves two spaces in a row, as in "3 9030 0 0 0 0  0 L=2".
        Using cnx As New MySqlConnection(StrConexao)
            cnx.Open()
            Using cmd As New MySqlCommand("SELECT * FROM SIS_CODEXEC WHERE CodRegra='R1' AND NroLinha>=@p0 ORDER BY NroLinha", cnx)
                cmd.Parameters.AddWithValue("@p0", desde)
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        linhas.Add(String.Join(" ", rd("NroLinha"), rd("CodOp"), rd("Oper1"), rd("Oper2"), rd("Aux1"), rd("Aux2"), rd("Constante"), rd("Desvio"), "L=" & rd("LinFonte")))
                    End While
                End Using
            End Using
        End Using
        Return linhas
    End Function

    <Fact>
    Public Sub TraduzUmaRegraSalvaELida()
        SalvaRegra("R1", "{VAR %QTD, }" & vbCrLf, "QTD = 10" & vbCrLf & "PARE" & vbCrLf)
        ' With the header cleared, the QTD declaration in the result can only come from the rule
        ' that CR_MontaSet reloads from storage. PARE yields 9030 at L=2, and the end of the rule
        ' adds a second 9030 at L=4.
        Editor.CR_aHeader = ""
        Editor.CR_MontaSet(crEnumModoMontaSet.REGRA_ATUAL)
        Assert.Equal(0S, Editor.CR_Traduz())
        Assert.Equal({"1 7010 0 1 0 0 QTD 0 L=0", "2 1611 0 0 0 0 10 0 L=1", "3 9030 0 0 0 0  0 L=2", "4 9030 0 0 0 0  0 L=4"}, Codigo())
    End Sub

    <Fact>
    Public Sub GeraMovimentosExpressoesEFuncoes()
        Assert.Equal(0S, Traduz(
            "QTD = 10" & vbLf &
            "TOT = { QTD + #100V * 2 }" & vbLf &
            "DT = DATA(""31/12/2020"")" & vbLf &
            "TOT = SOMA(QTD; 2)" & vbLf &
            "QTD = TEMMOVIMENTO(100)" & vbLf &
            "QTD = RI05" & vbLf &
            "QTD = CAMPODEUSUARIO(7)" & vbLf &
            "MENSAGEM(""Pronto""; 1)" & vbLf &
            "EXECUTE @OUTRA" & vbLf, tipo:=1))
        ' Only the first instruction of a source line carries its L number; the rest show L=0.
        ' Function calls push their arguments with 4501, CALL the function number held in o2 (32,
        ' 38), then store the result with 1111. EXECUTE @OUTRA becomes GOSUB OUTRA, and the
        ' message text is stored uppercased.
        Assert.Equal({
            "1 7010 0 1 0 0 QTD 0 L=0", "2 7010 1 1 0 0 TOT 0 L=0", "3 7010 2 0 0 0 DT 0 L=0", "4 7010 3 2 0 0 NOME 0 L=0",
            "5 1611 0 0 0 0 10 0 L=1",
            "6 1201 0 0 0 0  0 L=2", "7 3102 100 1 0 0  0 L=0", "8 3306 0 0 0 0 2 0 L=0", "9 1111 1 0 0 0  0 L=0",
            "10 1600 0 0 0 0 31/12/2020 0 L=3", "11 1110 2 0 0 0  0 L=0",
            "12 1201 0 0 0 0  0 L=4", "13 3106 0 0 0 0 2 0 L=0", "14 1111 1 0 0 0  0 L=0",
            "15 4501 1 0 0 0 100 0 L=5", "16 5010 1 32 0 0 0 0 L=0", "17 1111 0 0 0 0  0 L=0",
            "18 1411 5 0 0 0  0 L=6",
            "19 4501 0 0 0 0 7 0 L=7", "20 4501 0 0 0 0  1 0 L=0", "21 4501 0 0 0 0  10 0 L=0", "22 5010 1 38 0 0 0 0 L=0", "23 1111 0 0 0 0  0 L=0",
            "24 8010 1 0 0 0 PRONTO 0 L=8",
            "25 6020 0 0 0 0 OUTRA 0 L=9",
            "26 6030 0 0 0 0  0 L=11"}, Codigo())
    End Sub

    <Fact>
    Public Sub ResolveOsDesviosDeSeExecEDesvie()
        Assert.Equal(0S, Traduz(
            "SE QTD > 5 EE TOT < 100" & vbLf & "NOME = ""A""" & vbLf & "SENAO" & vbLf & "NOME = ""B""" & vbLf & "FIM" & vbLf &
            "SE QTD = 1 OU TOT = 2" & vbLf & "QTD = 3" & vbLf & "FIM" & vbLf &
            "EXEC QTD EM [ 1; 2 ] TOT = 5 FIM" & vbLf &
            "DESVIE :ROT" & vbLf & "QTD = 4" & vbLf & ":ROT:" & vbLf & "INTERROMPE" & vbLf))
        ' Codigo(5) skips the four DCLVAR rows. A comparison's Desvio is where control goes when
        ' the test fails. With EE, both tests go to 11 (the SENAO body), and the SE body ends with
        ' JUMP 12. With OU, a failed first test goes to 15 to try the second, and a passing one
        ' jumps through 14 to the body at 17. A DESVIE to a label jumps to the row after the
        ' label, which itself emits nothing.
        Assert.Equal({
            "5 1201 0 0 0 0  0 L=0", "6 2441 0 0 0 0 5 11 L=0", "7 1201 1 0 0 0  0 L=0", "8 2341 0 0 0 0 100 11 L=0",
            "9 1612 3 0 0 0 A 0 L=2", "10 6010 0 0 0 0  12 L=0", "11 1612 3 0 0 0 B 0 L=4",
            "12 1201 0 0 0 0  0 L=0", "13 2141 0 0 0 0 1 15 L=0", "14 6010 0 0 0 0  17 L=0", "15 1201 1 0 0 0  0 L=0",
            "16 2141 0 0 0 0 2 18 L=0", "17 1611 0 0 0 0 3 0 L=7",
            "18 4501 0 0 0 0 1 0 L=0", "19 4501 0 0 0 0 2 0 L=0", "20 4501 0 0 0 0  2 0 L=0", "21 4101 0 0 0 0  0 L=0",
            "22 4501 0 0 0 0  1 0 L=0", "23 5010 -1 100 0 0  0 L=0", "24 2141 0 0 0 0 1 26 L=0", "25 1611 1 0 0 0 5 0 L=9",
            "26 6010 0 0 0 0  28 L=10", "27 1611 0 0 0 0 4 0 L=11", "28 9040 0 0 0 0  0 L=13", "29 9030 0 0 0 0  0 L=15"}, Codigo(5))
    End Sub

    <Fact>
    Public Sub CasoSaltaDoFimDeCadaCorpoParaOFimDoComando()
        Assert.Equal(0S, Traduz("CASO QTD" & vbLf & "SEJA = 1 TOT = 1" & vbLf & "SEJA = 2 TOT = 2" & vbLf & "SEJA = 3 TOT = 3" & vbLf & "FIM" & vbLf))
        ' QTD is loaded once. A failed SEJA test goes to the next SEJA (9, 12), each body except
        ' the last ends with JUMP 14 past FIM, and the last body falls through.
        Assert.Equal({
            "5 1201 0 0 0 0  0 L=0",
            "6 2141 0 0 0 0 1 9 L=0", "7 1611 1 0 0 0 1 0 L=2", "8 6010 0 0 0 0  14 L=0",
            "9 2141 0 0 0 0 2 12 L=0", "10 1611 1 0 0 0 2 0 L=3", "11 6010 0 0 0 0  14 L=0",
            "12 2141 0 0 0 0 3 14 L=0", "13 1611 1 0 0 0 3 0 L=4",
            "14 9030 0 0 0 0  0 L=7"}, Codigo(5))
    End Sub

    <Fact>
    Public Sub ComparaComUmaDataADireita()
        Assert.Equal(0S, Traduz("SE DT = 01/02/2020" & vbLf & "QTD = 1" & vbLf & "FIM" & vbLf))
        ' The opcode's last digit follows the operand type: a date variable loads with 1200 and
        ' compares with 2140, while numeric ones use 1201 and 2141.
        Assert.Equal({"5 1200 2 0 0 0  0 L=0", "6 2140 0 0 0 0 01/02/2020 8 L=0", "7 1611 0 0 0 0 1 0 L=2"}, Codigo(5).GetRange(0, 3))
    End Sub

    <Fact>
    Public Sub MoveParaRegistradoresGerais()
        Assert.Equal(0S, Traduz("RG01% = #100V" & vbLf & "RG02% = RI05" & vbLf & "RG03$ = NOME" & vbLf & "QTD = NROPONTOSBENEFICIO(RG04$)" & vbLf))
        ' The register number goes in a1 when moving a rubric (RG01 gives a1 = 1) and in o2
        ' otherwise (RI05 to RG02 gives o1 = 5, o2 = 2). RG04$ as an argument is pushed with 4402.
        Assert.Equal({
            "5 1341 100 1 1 0  0 L=1", "6 1441 5 2 0 0  0 L=2", "7 1242 3 3 0 0  0 L=3",
            "8 4402 4 0 0 0  0 L=4"}, Codigo(5).GetRange(0, 4))
    End Sub

    <Fact>
    Public Sub OTipoDaRegraDecideOFimEUmaNovaTraducaoSubstituiAAnterior()
        Assert.Equal(0S, Traduz("QTD = 1" & vbLf & "TOT = 2" & vbLf))
        Assert.Equal("7 9030 0 0 0 0  0 L=4", Codigo().Last())
        Assert.Equal(0S, Traduz("QTD = 1" & vbLf, tipo:=1))
        ' Rows from 5 hold only the second translation's code, ending in RETURN, so the earlier
        ' STOP at row 7 was removed.
        Assert.Equal({"5 1611 0 0 0 0 1 0 L=1", "6 6030 0 0 0 0  0 L=3"}, Codigo(5))
    End Sub

    <Fact>
    Public Sub UmaTraducaoQueFalhaNaoPassaSuaLinhaParaAProxima()
        Assert.Equal(-1S, Traduz("QTD = 1" & vbLf & vbLf & "QTD = XYZ" & vbLf))
        Assert.Equal(0S, Traduz("QTD = 1" & vbLf))
        ' The first row still reports L=0, so the line count reached by the failed run does not
        ' carry into the next one.
        Assert.Equal("1 7010 0 1 0 0 QTD 0 L=0", Codigo(1)(0))
    End Sub

    Private Sub FalhaSemDeixarCodigo(ByVal fonte As String, ByVal erro As Integer, ByVal lexeme As String, ByVal posicao As Short, Optional ByVal header As String = HEADER)
        ' A valid translation first leaves code for R1. The failing one must return -1, report the
        ' error code, ERRO_CODIGO, the lexeme and the position, and leave no rows behind.
        Assert.Equal(0S, Traduz("QTD = 1"))
        Assert.Equal(-1S, Traduz(fonte, header))
        Assert.Equal(erro, Editor.CR_oCodErro)
        Assert.Equal(crEnumTipoErro.ERRO_CODIGO, Editor.CR_oTipoErro)
        Assert.Equal(lexeme, Editor.CR_oLexeme)
        Assert.Equal(posicao, Editor.CR_oPosicaoErro)
        Assert.Empty(Codigo())
    End Sub

    <Theory>
    <InlineData("QTD = XYZ", 65, "XYZ", 6)>
    <InlineData("QTD = RI99", 66, "RI99", 7)>
    <InlineData("QTD = #100", 71, "#100", 7)>
    <InlineData("QTD = #V", 72, "#", 7)>
    <InlineData("QTD = RG01", 706, "RG01", 7)>
    <InlineData("QTD = RG40%", 707, "RG40", 6)>
    <InlineData("DT = 12/2020", 22, "12/2020", 6)>
    <InlineData("FIM", 51, "FIM", 0)>
    <InlineData("SE QTD = 1 QTD = 2", 53, "", 19)>
    <InlineData("MENSAGEM(""x"" 0)", 55, "0", 13)>
    <InlineData("MENSAGEM ""x""; 0)", 59, "X", 11)>
    <InlineData("MENSAGEM(""x""; 0", 60, "", 16)>
    <InlineData("DESVIE 5", 57, "5", 7)>
    <InlineData("NOME = 1", 64, "1", 7)>
    <InlineData("QTD = TEMMOVIMENTO(999)", 93, "999", 19)>
    <InlineData("DESVIE :NUNCA", 95, "", 14)>
    <InlineData("EXECUTE @R1", 732, "R1", 9)>
    Public Sub ErroLexicoSintaticoOuSemantico(ByVal fonte As String, ByVal erro As Integer, ByVal lexeme As String, ByVal posicao As Short)
        FalhaSemDeixarCodigo(fonte, erro, lexeme, posicao)
    End Sub

    <Fact>
    Public Sub TextoSemAspaDeFechamentoTerminaNoFimDaRegra()
        Dim ret As Short = 0
        ' Runs on a background thread with a 30-second Join, so a tokenizer that never reaches the
        ' end fails the test instead of hanging the run. The unclosed quote must end at the end of
        ' the rule with error 55.
        Dim traducao As New Threading.Thread(Sub() ret = Traduz("MENSAGEM(""abc")) With {.IsBackground = True}
        traducao.Start()
        Assert.True(traducao.Join(30000), "the translation does not end")
        Assert.Equal(-1S, ret)
        Assert.Equal(55, Editor.CR_oCodErro)
    End Sub

    <Fact>
    Public Sub MaisDe32VariaveisDa74()
        Dim header As String = "{VAR "
        ' Declares 33 numeric variables, A1 to A33. One more than 32 must fail with 74, an empty
        ' lexeme and position 0.
        For i As Integer = 1 To 33
            header &= "%A" & i & ", "
        Next
        FalhaSemDeixarCodigo("A1 = 1", 74, "", 0, header & "}")
    End Sub

End Class
