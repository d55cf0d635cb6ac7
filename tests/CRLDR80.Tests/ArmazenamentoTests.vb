Imports CRLib80

''' <summary>
''' Tests of storing, reading, searching and deleting rules. Each test starts from tables emptied by
''' Banco and from an editor that must call Inicializa before it touches the database.
''' </summary>
Public Class ArmazenamentoTests
    Inherits Banco

    ''' <summary>
    ''' The header is 12 characters with its line break. The long-text test subtracts this length to
    ''' place its backslash exactly.
    ''' </summary>
    Private Const HEADER As String = "{VAR %A, }" & vbCrLf

    <Fact>
    Public Sub ContaAsRegrasDoBanco()
        Inicializa()
        Assert.Equal(0, Editor.CR_CalcNroRegs())
        SalvaRegra("R1", HEADER, "A = 1")
        Assert.Equal(1, Editor.CR_CalcNroRegs())
    End Sub

    <Fact>
    Public Sub InicializaRecusaSemConexaoSemClasseOuComSenhaErrada()
        ' With no connection string the editor fails with 1001. With a string but no database
        ' class it fails with 1002, which is a warning.
        Dim semNada As New CREditorLDR()
        Assert.False(semNada.CR_Inicializa())
        Assert.Equal(1001, semNada.CR_oCodErro)
        semNada.CR_iStrConexao = StrConexao
        Assert.False(semNada.CR_Inicializa())
        Assert.Equal(1002, semNada.CR_oCodErro)
        Assert.Equal(crEnumTipoErro.ERRO_AVISO, semNada.CR_oTipoErro)

        Dim senhaErrada As New CREditorLDR()
        ' Putting text right after "Password=" changes the password, so the server refuses the
        ' login and its "denied" message reaches CR_oMsgErro.
        senhaErrada.CR_iStrConexao = StrConexao.Replace("Password=", "Password=errada")
        senhaErrada.CR_iClasseBD = 3
        Assert.False(senhaErrada.CR_Inicializa())
        Assert.Contains("denied", senhaErrada.CR_oMsgErro)

        Inicializa()
    End Sub

    <Fact>
    Public Sub AntesDeInicializarOsMetodosRespondem1003()
        ' Before CR_Inicializa every method answers 1003. Functions return -1 or False, and
        ' CR_Salva sets CR_oRetorno to 2.
        Assert.Equal(-1, Editor.CR_ExisteRegra("R1"))
        Assert.Equal(1003, Editor.CR_oCodErro)
        Editor.CR_aCodRegra = "R1"
        Editor.CR_Salva(-1)
        Assert.Equal(1003, Editor.CR_oCodErro)
        Assert.Equal(2, Editor.CR_oRetorno)
        Editor.CR_MontaSet(crEnumModoMontaSet.TODAS_REGRAS)
        Assert.Equal(1003, Editor.CR_oCodErro)
        Assert.Equal(-1, Editor.CR_Pesquisa("A"))
        Assert.Equal(1003, Editor.CR_oCodErro)
        Editor.CR_Exclui()
        Assert.Equal(1003, Editor.CR_oCodErro)
        Assert.False(Editor.CR_AlteraTipo(0))
        Assert.Equal(1003, Editor.CR_oCodErro)
    End Sub

    <Fact>
    Public Sub SalvaInsereOuAtualizaConformeOModo()
        Inicializa()
        SalvaRegra("R1", HEADER, "A = 1")
        Editor.CR_aDescricao = "Nova"
        ' Mode 1 only inserts, so saving the existing R1 this way fails with 15 and CR_oRetorno 2.
        ' Mode 0 then updates R1, changing both its description and its type.
        Editor.CR_Salva(1)
        Assert.Equal(15, Editor.CR_oCodErro)
        Assert.Equal(2, Editor.CR_oRetorno)
        Editor.CR_aTipo = 1
        Editor.CR_Salva(0)
        Assert.Equal(0, Editor.CR_oRetorno)
        Assert.Equal("Nova", Sql("SELECT regDenominacao FROM REM_REGRA WHERE regCodRegra='R1' AND regTipo=1"))

        Editor.CR_aCodRegra = "R2"
        ' Mode 0 only updates, so the unsaved R2 fails with 45. Mode 1 then inserts it.
        Editor.CR_Salva(0)
        Assert.Equal(45, Editor.CR_oCodErro)
        Editor.CR_Salva(1)
        Assert.Equal(0, Editor.CR_oRetorno)
        Editor.CR_aCodRegra = ""
        ' An empty code fails with 41, a numbered error of type ERRO_CODIGO, and leaves R1 and R2
        ' as the only two rows.
        Editor.CR_Salva(-1)
        Assert.Equal(41, Editor.CR_oCodErro)
        Assert.Equal(crEnumTipoErro.ERRO_CODIGO, Editor.CR_oTipoErro)
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM REM_REGRA"))
    End Sub

    <Fact>
    Public Sub TextoLongoVaiEmSegmentosEVoltaInteiro()
        Inicializa()
        ' The backslash at 250 is doubled by the escape; it must not be cut from its double.
        Dim fonte As String = New String("x"c, 250 - Len(HEADER) - 1) & "\" & "A = { A \ 2 }" & New String("y"c, 300)
        ' 12 header characters plus 237 x's put the backslash at character 250. The 563 characters
        ' are stored in three segments, and the first segment ends with the backslash.
        SalvaRegra("R1", HEADER, fonte)
        Assert.Equal(3L, Sql("SELECT COUNT(*) FROM REM_REGRA_FONTE WHERE regCodRegra='R1'"))
        Assert.Equal("\", Right(CStr(Sql("SELECT regTextoSegmento FROM REM_REGRA_FONTE WHERE regNroSegmento=1")), 1))

        ' Clearing CR_aFonte first shows that MontaSet reloads it, joining the segments back into
        ' the exact source. CR_aCodRegra is still R1 from the save.
        Editor.CR_aFonte = ""
        Editor.CR_MontaSet(crEnumModoMontaSet.REGRA_ATUAL)
        Assert.Equal(0, Editor.CR_oRetorno)
        Assert.Equal(fonte, Editor.CR_aFonte)
    End Sub

    <Fact>
    Public Sub LeUmaRegraComHeaderSeparado()
        Inicializa()
        SalvaRegra("R1", "{var %a, }" & vbCrLf, "A = 1" & vbCrLf)
        Editor.CR_aHeader = ""
        Editor.CR_aFonte = ""
        ' The header is saved and the code is asked for in lower case. Reading back gives the code
        ' R1 and the header in upper case without its line break, with the source kept apart.
        Editor.CR_aCodRegra = "r1"
        Editor.CR_MontaSet(crEnumModoMontaSet.REGRA_ATUAL)
        Assert.Equal(0, Editor.CR_oRetorno)
        Assert.Equal("R1", Editor.CR_aCodRegra)
        Assert.Equal("Regra R1", Editor.CR_aDescricao)
        Assert.Equal("{VAR %A, }", Editor.CR_aHeader)
        Assert.Equal("A = 1" & vbCrLf, Editor.CR_aFonte)
        ' REGRA_ATUAL holds one rule, so the next read gives 1, the end of the set.
        Editor.CR_LeProximo()
        Assert.Equal(1, Editor.CR_oRetorno)
        Editor.CR_FechaSet()

        Editor.CR_aCodRegra = "NAOHA"
        Editor.CR_MontaSet(crEnumModoMontaSet.REGRA_ATUAL)
        ' An unknown code gives an empty set with CR_oRetorno 1, not an error code.
        Assert.Equal(1, Editor.CR_oRetorno)
    End Sub

    <Fact>
    Public Sub LeTodasAsRegrasEmOrdemDeCodigo()
        Inicializa()
        ' The rules are saved out of order, with B of type 1. The loop reads while CR_oRetorno is
        ' 0, and the set comes back ordered by code, each row with its type and source.
        SalvaRegra("B", HEADER, "A = 2", 1)
        SalvaRegra("A", HEADER, "A = 1")
        SalvaRegra("C", HEADER, "A = 3")
        Dim lidas As New List(Of String)
        Editor.CR_MontaSet(crEnumModoMontaSet.TODAS_REGRAS)
        While Editor.CR_oRetorno = 0
            lidas.Add(Editor.CR_aCodRegra & Editor.CR_aTipo & Editor.CR_aFonte)
            Editor.CR_LeProximo()
        End While
        Editor.CR_FechaSet()
        Assert.Equal({"A0A = 1", "B1A = 2", "C0A = 3"}, lidas)
        Assert.Equal(1, Editor.CR_oRetorno)
    End Sub

    <Fact>
    Public Sub PesquisaOTextoNasFontes()
        Inicializa()
        SalvaRegra("R1", HEADER, "A = VALOR")
        SalvaRegra("R2", HEADER, "A = 2")
        SalvaRegra("R3", HEADER, "A = valor + 1")
        ' The search ignores case, so VALOR and valor give 2 hits. Items are numbered from 1 as
        ' "code - description". Index 0 or 3 gives "", and a search with no hits clears the
        ' earlier list.
        Assert.Equal(2, Editor.CR_Pesquisa("valor"))
        Assert.Equal("R1 - Regra R1", Editor.CR_GetItemPesquisa(1))
        Assert.Equal("R3 - Regra R3", Editor.CR_GetItemPesquisa(2))
        Assert.Equal("", Editor.CR_GetItemPesquisa(3))
        Assert.Equal("", Editor.CR_GetItemPesquisa(0))
        Assert.Equal(0, Editor.CR_Pesquisa("NADA"))
        Assert.Equal("", Editor.CR_GetItemPesquisa(1))
    End Sub

    <Fact>
    Public Sub ExisteRegra()
        Inicializa()
        SalvaRegra("R1", HEADER, "A = 1")
        Assert.Equal(1, Editor.CR_ExisteRegra("r1"))
        Assert.Equal(0, Editor.CR_ExisteRegra("R2"))
    End Sub

    <Fact>
    Public Sub ExcluiARegraSeNenhumaRubricaAUsa()
        Inicializa()
        SalvaRegra("R1", HEADER, "A = 1")
        ' Translating first lets the final count check that SIS_CODEXEC is emptied along with the
        ' rule and its source.
        Assert.Equal(0, Editor.CR_Traduz())
        ' A RUBRICA row naming R1 blocks the deletion with warning 1005 and CR_oRetorno 2, and the
        ' rule stays.
        Sql("INSERT INTO RUBRICA VALUES ('000', 100, 'R1')")
        Editor.CR_Exclui()
        Assert.Equal(1005, Editor.CR_oCodErro)
        Assert.Equal(2, Editor.CR_oRetorno)
        Assert.Equal(1, Editor.CR_ExisteRegra("R1"))

        Sql("DELETE FROM RUBRICA")
        Editor.CR_Exclui()
        Assert.Equal(0, Editor.CR_oRetorno)
        Assert.Equal(0L, Sql("SELECT (SELECT COUNT(*) FROM REM_REGRA) + (SELECT COUNT(*) FROM REM_REGRA_FONTE) + (SELECT COUNT(*) FROM SIS_CODEXEC)"))
    End Sub

    <Fact>
    Public Sub AlteraOTipoDaRegra()
        Inicializa()
        SalvaRegra("R1", HEADER, "A = 1")
        ' Passing 0 stores regTipo 1, and passing 1 stores 0.
        Assert.True(Editor.CR_AlteraTipo(0))
        Assert.Equal(1S, Sql("SELECT regTipo FROM REM_REGRA"))
        Assert.True(Editor.CR_AlteraTipo(1))
        Assert.Equal(0S, Sql("SELECT regTipo FROM REM_REGRA"))

        Sql("INSERT INTO RUBRICA VALUES ('000', 100, 'R1')")
        ' Once a RUBRICA row uses R1 the change is refused with 733, and the stored type stays 0.
        Assert.False(Editor.CR_AlteraTipo(0))
        Assert.Equal(733, Editor.CR_oCodErro)
        Assert.Equal(0S, Sql("SELECT regTipo FROM REM_REGRA"))
    End Sub

    <Fact>
    Public Sub DisposeFechaAConexao()
        Inicializa()
        Assert.Equal(0, Editor.CR_CalcNroRegs())
        Editor.Dispose()
        ' After Dispose the connection is gone, so counting fails with -1.
        Assert.Equal(-1, Editor.CR_CalcNroRegs())
    End Sub

End Class
