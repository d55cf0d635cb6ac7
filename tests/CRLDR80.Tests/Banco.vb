' The test database: a connection string from CRLDR_TEST_CNX, emptied before each test.
Imports CRLib80
Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the test classes. Its constructor empties the six tables the editor uses and configures
''' an editor that is not yet initialized, and Dispose releases that editor after each test.
''' </summary>
Public MustInherit Class Banco
    Implements IDisposable

    Public Shared ReadOnly Property StrConexao As String = Environment.GetEnvironmentVariable("CRLDR_TEST_CNX")

    Protected ReadOnly Editor As New CREditorLDR()

    Protected Sub New()
        ' This runs before every test because xUnit builds a new instance for each test. Parallel
        ' runs are off because all tests share these tables.
        For Each tabela As String In {"REM_REGRA", "REM_REGRA_FONTE", "SIS_CODEXEC", "RUBRICA", "REGINTERNO", "ESTRUT_CAMPO_USUARIO"}
            Sql("DELETE FROM " & tabela)
        Next
        Editor.CR_iStrConexao = StrConexao
        Editor.CR_iClasseBD = 3
    End Sub

    Protected Sub Inicializa()
        Assert.True(Editor.CR_Inicializa(), Editor.CR_oMsgErro)
    End Sub

    Protected Shared Function Sql(ByVal comando As String, ParamArray valores() As Object) As Object
        Using cnx As New MySqlConnection(StrConexao)
            cnx.Open()
            Using cmd As New MySqlCommand(comando, cnx)
                For i As Integer = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, valores(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Sets a rule through the properties and saves it with CR_Salva(-1).</summary>
    Protected Sub SalvaRegra(ByVal codigo As String, ByVal header As String, ByVal fonte As String, Optional ByVal tipo As Short = 0)
        Editor.CR_aCodRegra = codigo
        Editor.CR_aDescricao = "Regra " & codigo
        Editor.CR_aTipo = tipo
        Editor.CR_aHeader = header
        Editor.CR_aFonte = fonte
        Editor.CR_Salva(-1)
        ' Every helper save must succeed; a failure stops the test here rather than later at a
        ' confusing assert.
        Assert.Equal(0, Editor.CR_oRetorno)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Dispose()
    End Sub

End Class
