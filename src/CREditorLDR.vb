' Edits rules kept in the REM_REGRA table, with each rule's source text stored as numbered
' 250-character segments in REM_REGRA_FONTE. Rules can be imported from a text file, saved, loaded
' one at a time through a recordset cursor, searched, deleted, switched between type 0 and type 1,
' and passed to a translator. The caller sets CR_iStrConexao and CR_iClasseBD, then calls
' CR_Inicializa; most data methods refuse to work with code 1003 until that call has succeeded.
' The connection, the file-reading position and the translator inputs live in R_-prefixed
' variables that are not fields of this class. Each public method clears the error record through
' sLimpaRegErro and reports problems through the CR_o properties. Several methods also set
' mRetorno: 0 means success, 1 means there is no row, and 2 means an error.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports VBLibrary
Imports CRLib80

<ProgId("CRLDR77.CREditorLDR"), VB6Annotation(GlobalClass:=True), VB6Object("CRLDR77.CREditorLDR")> Public Class CREditorLDR
    Implements IDisposable

    ''' <summary>
    ''' Cursor over REM_REGRA rows. CR_MontaSet opens it, CR_LeProximo advances it, sMoveDados
    ''' copies its current row into the fields, and CR_FechaSet closes it.
    ''' </summary>
    Private mvarDset As ADODB.Recordset
    ''' <summary>
    ''' Set to True only by a successful CR_Inicializa. CR_Salva, CR_AlteraTipo, CR_Pesquisa,
    ''' CR_MontaSet, CR_ExisteRegra and CR_Exclui all return error 1003 while it is False.
    ''' </summary>
    Private mInicializado As Boolean
    ''' <summary>
    ''' Filled by CR_Pesquisa. Index 0 always holds the placeholder "*", and real hits occupy
    ''' indexes 1 to the count that CR_Pesquisa returned.
    ''' </summary>
    Private mListaPesquisa() As String
    ''' <summary>
    ''' Outcome of the last call to CR_Salva, CR_MontaSet, sMoveDados, CR_LeProximo or CR_Exclui.
    ''' sLimpaRegErro does not reset it.
    ''' </summary>
    Private mRetorno As Integer
    ''' <summary>
    ''' The constructor sets this to -1, which makes CR_Inicializa refuse to run. The value 2
    ''' selects a server-side cursor, and 3 turns on backslash doubling in fEscapeBarra.
    ''' </summary>
    Private mClasseBD As Short
    Private mStrConexao As String
    Private mDescricao As String
    Private mCodRegra As String
    Private mTipo As Short
    Private mFonte As String
    Private mHeader As String
    Private mCodErro As Integer
    Private mMsgErro As String
    Private mTipoErro As crEnumTipoErro
    Private mOndeOcorreu As String
    ''' <summary>
    ''' Set only when CR_Traduz fails, together with mPosErro.
    ''' </summary>
    Private mLexeme As String
    Private mPosErro As Short

    ''' <summary>
    ''' When this is False, CR_ShowAssembly does nothing.
    ''' </summary>
    Private mRSDLigado As Boolean

#Region "PROPRIEDADES DE ACESSO ATRIBUTO"

    Public Property CR_aDescricao() As String
        Get
            CR_aDescricao = mDescricao
        End Get
        Set(ByVal Value As String)
            mDescricao = Value
        End Set
    End Property
    Public Property CR_aCodRegra() As String
        Get
            CR_aCodRegra = mCodRegra
        End Get
        Set(ByVal Value As String)
            ' Codes are stored upper-cased, matching CR_ExtraiRegra and the upper-cased lookup in
            ' CR_ExisteRegra.
            mCodRegra = UCase(Value)
        End Set
    End Property
    Public Property CR_aTipo() As Short
        Get
            CR_aTipo = mTipo
        End Get
        Set(ByVal Value As Short)
            mTipo = Value
        End Set
    End Property
    Public Property CR_aFonte() As String
        Get
            CR_aFonte = mFonte
        End Get
        Set(ByVal Value As String)
            mFonte = Value
        End Set
    End Property
    Public Property CR_aHeader() As String
        Get
            CR_aHeader = mHeader
        End Get
        Set(ByVal Value As String)
            mHeader = Value
        End Set
    End Property

    Public WriteOnly Property CR_iRSDLigado() As Boolean
        Set(ByVal Value As Boolean)
            mRSDLigado = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns hit number pIndice from the last CR_Pesquisa, counting from 1. It returns an empty
    ''' string when there were no hits, when the index is out of range (index 0 does not return the
    ''' "*" placeholder), or when an error occurs. For example, after 3 hits only indexes 1 to 3
    ''' return text.
    ''' </summary>
    Public Function CR_GetItemPesquisa(ByVal pIndice As Short) As String

        On Error GoTo Err_CR_GetItemPesquisa
        CR_GetItemPesquisa = ""
        ' An upper bound of 0 means only the placeholder is present.
        If UBound6(mListaPesquisa, 1) = 0 Then
            Exit Function
        End If

        If pIndice < 1 Or pIndice > UBound6(mListaPesquisa, 1) Then
            Exit Function
        End If

        CR_GetItemPesquisa = mListaPesquisa(pIndice)

Exit_CR_GetItemPesquisa:
        Exit Function

Err_CR_GetItemPesquisa:
        CR_GetItemPesquisa = ""
        Resume Exit_CR_GetItemPesquisa

    End Function

    ''' <summary>
    ''' Reads the next rule from a text file. The expected layout is the word REGRA: (in any case),
    ''' a code, then the name in square brackets, then source lines ending with the word FIM
    ''' followed by an underscore. It returns 0 and fills mCodRegra, mDescricao and mFonte (clearing
    ''' mHeader) when a rule is read. It returns 1 when only blanks remain before the end of the
    ''' file. It returns -1 when the file is missing, the layout is broken (mCodErro is set) or a
    ''' run-time error occurs. Every result other than 0 closes the file.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Function CR_ExtraiRegra(ByVal pArq As String, ByVal pModo As crEnumModoImportRegra) As Short

        Dim cLex As String
        Dim cCar As String
        Dim cLinha As String
        Dim cPict As String
        Dim cNomeObjeto As String
        Dim iEst As Short
        ' Holds return points for a GoSub-style layout. Each call site pushes a number and jumps
        ' to a routine such as LeCaracter, and RetornaGoSub pops that number to jump back. The
        ' outer frame 1 leads to Retorno1, where iEst selects the result: 0 means a rule was read,
        ' 1 means failure and 2 means end of file.
        Dim Estack As New Stack(Of Integer)
        On Error GoTo fExtraiRegraErr

        cLex = ""
        cCar = ""
        cLinha = ""
        cPict = ""
        cNomeObjeto = ""
        sLimpaRegErro()
        CR_ExtraiRegra = -1

        If pModo = crEnumModoImportRegra.MODO_IMPORT_REGRA_UNICA Then
            If Dir6(pArq, FileAttribute.Normal) = "" Then
                mCodErro = 1006
                mMsgErro = "Arquivo de importação não encontrado!"
                mTipoErro = crEnumTipoErro.ERRO_AVISO
                mOndeOcorreu = "Abertura Arq. Importação"
                Exit Function
            End If
            ' A file that an earlier import left open is closed first.
            If Not R_fFimArq Then FileClose6(R_iArqImp)
            R_fFimArq = False
            R_iArqImp = FreeFile6(0)
            FileOpen6(R_iArqImp, pArq, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

            R_iPosTexto = 0
            R_iTamTexto = 0
        End If

        ' In the non-single mode, a call made after an earlier one reached the end of the file
        ' returns 1 at once.
        If R_fFimArq Then
            CR_ExtraiRegra = 1
            GoTo fExtraiRegraExit
        End If

        '.. Limpa numero e nome do objeto
        R_sCodRegra = ""
        R_sNomeRegra = ""
        R_sFonte = ""

        ' Frame 1 stays at the bottom of the stack for the whole parse, so any unwinding finally
        ' reaches Retorno1.
        Estack.Push(1)
        GoTo ExtraiObjeto
Retorno1:
        ' iEst is still 0 only when the parse ends through the FIM_ path. Every other path to
        ' Retorno1 sets it to 1 or 2, and value 1 falls through with the result still -1.
        Select Case iEst
            Case 0
                mCodRegra = R_sCodRegra
                mDescricao = R_sNomeRegra
                mFonte = R_sFonte
                mHeader = ""
                CR_ExtraiRegra = 0
                ' On success the import file stays open and the read position is kept, so the next
                ' call in a non-single mode continues after this rule. A single-mode call closes it.
                Exit Function
            Case 2
                CR_ExtraiRegra = 1
        End Select

fExtraiRegraExit:
        FileClose6(R_iArqImp)

        Exit Function

fExtraiRegraErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mOndeOcorreu = "Método: ExtraiRegra"
        FileClose6(R_iArqImp)
        Resume fExtraiRegraExit

        '.. Rotina Principal
ExtraiObjeto:
        cNomeObjeto = ""
        '.. Pula Brancos
PulaBrancos:
        Estack.Push(2)
        GoTo LeCaracter
Retorno2:
        ' Reaching the end of the file while skipping blanks is the normal end of an import, so it
        ' returns 1 rather than an error.
        If cCar = Chr(26) Then
            iEst = 2
            GoTo RetornaGoSub
        End If
        ' Line breaks arrive as vbCr because LeLinha appends one to each line. The empty-string
        ' case covers Mid reading past the end of the line.
        If cCar = vbCr OrElse cCar = "" OrElse cCar = " " Then
            GoTo PulaBrancos
        End If
        '.. Mesma Linha
LeNomeObjeto:
        ' Characters are upper-cased as they are collected, so "regra:" is also accepted.
        cNomeObjeto = cNomeObjeto & UCase(cCar)
        Estack.Push(3)
        GoTo LeCaracter
Retorno3:
        If cCar = Chr(26) Then
            iEst = 1
            GoTo RetornaGoSub
        End If
        If cCar <> " " Then
            GoTo LeNomeObjeto
        End If

        ' The keyword must be exactly REGRA: with no space before the colon. Anything else gives
        ' error 307, with mMsgErro left empty.
        If cNomeObjeto <> "REGRA:" Then
            mCodErro = 307
            iEst = 1
            GoTo RetornaGoSub
        End If

        '.. Pula Brancos anteriores ao cod. objeto
PulaBrancosCodigo:
        Estack.Push(4)
        GoTo LeCaracter
Retorno4:
        If cCar = Chr(26) Then
            iEst = 1
            GoTo RetornaGoSub
        End If
        If cCar = " " Then
            GoTo PulaBrancosCodigo
        End If
        '.. Cod. Objeto
LeCodigo:
        ' The code ends only at a space, so the code must be followed by a space before the
        ' bracket.
        R_sCodRegra = R_sCodRegra & cCar
        Estack.Push(5)
        GoTo LeCaracter
Retorno5:
        If cCar = Chr(26) Then
            iEst = 1
            GoTo RetornaGoSub
        End If
        If cCar <> " " Then
            GoTo LeCodigo
        End If
        If Trim(R_sCodRegra) = "" Then
            mCodErro = 41
            iEst = 1
            GoTo RetornaGoSub
        End If

        ' For example, "ABCDEFGHIJ" is cut to "ABCDEFGH", and then the next line upper-cases it.
        If Len6(R_sCodRegra) > 8 Then
            R_sCodRegra = Left(R_sCodRegra, 8)
        End If

        R_sCodRegra = UCase(R_sCodRegra)

        '.. Pula brancos ate o nome
PulaBrancosNome:
        Estack.Push(6)
        GoTo LeCaracter
Retorno6:
        If cCar = Chr(26) Then
            iEst = 1
            GoTo RetornaGoSub
        End If
        If cCar = " " Then
            GoTo PulaBrancosNome
        End If
        ' Only spaces may separate the code from "[". Any other character gives error 308.
        If cCar <> "[" Then
            mCodErro = 308
            iEst = 1
            GoTo RetornaGoSub
        End If
        Estack.Push(7)
        GoTo LeCaracter
Retorno7:
        ' An empty name, written "[]", gives error 86, the same code as a name that is only
        ' blanks.
        If cCar = "]" Then
            mCodErro = 86
            iEst = 1
            GoTo RetornaGoSub
        End If
        '.. Le nome da regra
LeNomeRegra:
        R_sNomeRegra = R_sNomeRegra & cCar
        Estack.Push(8)
        GoTo LeCaracter
Retorno8:
        ' A line break inside the brackets is skipped without being added, so the name can
        ' continue on the next line with no break in it.
        If cCar = vbCr Then
            Estack.Push(9)
            GoTo LeCaracter
        End If
Retorno9:
        If cCar = Chr(26) Then
            iEst = 1
            GoTo RetornaGoSub
        End If
        If cCar <> "]" Then
            GoTo LeNomeRegra
        End If
        If Trim(R_sNomeRegra) = "" Then
            mCodErro = 86
            iEst = 1
            GoTo RetornaGoSub
        End If
        ' Names longer than 32 characters are cut to 32.
        If Len6(R_sNomeRegra) > 32 Then
            R_sNomeRegra = Left(R_sNomeRegra, 32)
        End If
        Estack.Push(10)
        GoTo LeCaracter
Retorno10:
        ' When "]" ends its line, the line break is consumed so the source does not start with a
        ' blank line. Text that follows "]" on the same line becomes the start of the source.
        If cCar = vbCr Then
            Estack.Push(11)
            GoTo LeCaracter
        End If
        '.. Extrai o fonte da regra
LeFonte:
        ' Letters build up in cLex until a non-letter arrives. The pending word is then appended,
        ' followed by the character itself. The word FIM followed directly by an underscore ends
        ' the rule, and neither the word nor the underscore is kept. For example, "X=1 FIM_" gives
        ' the source "X=1 ". Longer words such as "AFIM_" do not end the rule.
        cPict = UCase(cCar)
        If oDLL.CR_fIsLetra(cPict) Then
            cLex = cLex & cCar
        Else
            If cLex = "FIM" Then
                If cCar = "_" Then
                    ' Frame 12 makes RetornaGoSub pop once more, straight down to frame 1 with
                    ' iEst still 0. The character read here is thrown away.
                    Estack.Push(12)
                    GoTo LeCaracter
                Else
                    R_sFonte = R_sFonte & cLex
                    cLex = ""
                End If
            Else
                R_sFonte = R_sFonte & cLex
                cLex = ""
            End If

            ' A file that ends before FIM_ fails with iEst 1.
            If cPict = Chr(26) Then
                iEst = 1
                GoTo RetornaGoSub
            ElseIf cPict = vbCr Then
                ' A vbCr added by LeLinha becomes a full vbCrLf in the stored source.
                R_sFonte = R_sFonte & vbCrLf
            Else
                R_sFonte = R_sFonte & cCar
            End If
        End If
        Estack.Push(13)
        GoTo LeCaracter

        '.. Le a proxima linha do arquivo
LeLinha:
        ' Every line gets a trailing vbCr, and R_iPosTexto is reset to 1 so the caller reads the
        ' first character. At the end of the file, the sentinel Chr(26) is the only character, and
        ' R_fFimArq makes later calls return 1.
        If Not EOF6(R_iArqImp) Then
            cLinha = FileLineInput6(R_iArqImp)
            R_iPosTexto = 1
            cLinha = cLinha & vbCr
            R_iTamTexto = Len6(cLinha)
        Else
            R_iPosTexto = 1
            R_fFimArq = True
            cLinha = Chr(26)
        End If
        GoTo RetornaGoSub

        '.. Pega o proximo caracter do fonte
LeCaracter:
        ' The position is advanced before the bound is checked. Position 0, as set by the single
        ' mode, therefore loads a line on the first read.
        R_iPosTexto = R_iPosTexto + 1
        If R_iPosTexto > R_iTamTexto Then
            Estack.Push(14)
            GoTo LeLinha
        End If
Retorno14:
        cCar = Mid(cLinha, R_iPosTexto, 1)

RetornaGoSub:
        ' An empty stack would mean a return with no matching call. Error 3 sends control to
        ' fExtraiRegraErr.
        If Estack.Count = 0 Then Err.Raise(3)
        Select Case Estack.Pop()
            Case 1
                GoTo Retorno1
            Case 2
                GoTo Retorno2
            Case 3
                GoTo Retorno3
            Case 4
                GoTo Retorno4
            Case 5
                GoTo Retorno5
            Case 6
                GoTo Retorno6
            Case 7
                GoTo Retorno7
            Case 8
                GoTo Retorno8
            Case 9
                GoTo Retorno9
            Case 10
                GoTo Retorno10
            Case 11
                ' Frames 11 and 13 loop back into LeFonte, so reading source repeats one character
                ' at a time until FIM_ or the end of the file.
                GoTo LeFonte
            Case 12
                GoTo RetornaGoSub
            Case 13
                GoTo LeFonte
            Case 14
                GoTo Retorno14
        End Select

    End Function

    ''' <summary>
    ''' Passes the code through R_sCodRegra and shows fCodObj with style 0 (modeless). It works only
    ''' when CR_iRSDLigado was set to True, and it ignores any errors.
    ''' </summary>
    Public Sub CR_ShowAssembly(ByVal pCodRegra As String)

        On Error Resume Next

        If Not mRSDLigado Then
            Exit Sub
        End If

        R_sCodRegra = pCodRegra
        fCodObj.Show(0, Nothing)

    End Sub
    ''' <summary>
    ''' Checks the connection string and the database class, opens R_oCnx with a 300-second timeout,
    ''' and creates oCodObj bound to that connection and class. It then loads the reserved words. It
    ''' returns True only when all of these steps succeed.
    ''' </summary>
    Public Function CR_Inicializa() As Boolean


        On Error GoTo fInicializaErr
        sLimpaRegErro()
        mInicializado = False
        mOndeOcorreu = "Inicialização"

        ' These checks come before Open, so a missing setting is reported as a warning rather than
        ' as an ADO error.
        If mStrConexao = "" Then
            mCodErro = 1001
            mMsgErro = "Falta a string de conexão!"
            mTipoErro = crEnumTipoErro.ERRO_AVISO
            GoTo fInicializaExit
        ElseIf mClasseBD = -1 Then
            mCodErro = 1002
            mMsgErro = "Falta a classe do BD!"
            mTipoErro = crEnumTipoErro.ERRO_AVISO
            GoTo fInicializaExit
        End If

        With R_oCnx
            .ConnectionTimeout = 300
            ' Class 2 uses a server-side cursor, and every other class uses a client-side cursor.
            If mClasseBD = 2 Then
                .CursorLocation = ADODB.CursorLocationEnum.adUseServer
            Else
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            End If
            .Open(mStrConexao)
        End With

        'Instancia Objeto Código Objeto
        oCodObj = New oCodObjeto
        With oCodObj
            .BD = R_oCnx
            .TipoBanco = mClasseBD
        End With

        R_sLoadPalReservadas()

        mInicializado = True

fInicializaExit:
        CR_Inicializa = mInicializado
        Exit Function

        '.. Rotina de tratamento de erro
fInicializaErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mInicializado = False
        Resume fInicializaExit
    End Function

    ''' <summary>
    ''' Must be set before CR_Inicializa. An empty value gives error 1001.
    ''' </summary>
    Public WriteOnly Property CR_iStrConexao() As String
        Set(ByVal Value As String)
            mStrConexao = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before CR_Inicializa. Leaving the value at -1 gives error 1002.
    ''' </summary>
    Public WriteOnly Property CR_iClasseBD() As Short
        Set(ByVal Value As Short)
            mClasseBD = Value
        End Set
    End Property

    ''' <summary>
    ''' The error code and message are reset by sLimpaRegErro at the start of most calls, so they
    ''' describe only the latest call. Some codes (41, 45, 15, 733, 307, 308, 86) leave the message
    ''' empty.
    ''' </summary>
    Public ReadOnly Property CR_oCodErro() As Integer
        Get
            CR_oCodErro = mCodErro
        End Get
    End Property

    Public ReadOnly Property CR_oMsgErro() As String
        Get
            CR_oMsgErro = mMsgErro
        End Get
    End Property

    Public ReadOnly Property CR_oTipoErro() As crEnumTipoErro
        Get
            CR_oTipoErro = mTipoErro
        End Get
    End Property
    Public ReadOnly Property CR_oOndeOcorreu() As String
        Get
            CR_oOndeOcorreu = mOndeOcorreu
        End Get
    End Property

    Public ReadOnly Property CR_oRetorno() As Integer
        Get
            CR_oRetorno = mRetorno
        End Get
    End Property

    Public ReadOnly Property CR_oLexeme() As String
        Get
            CR_oLexeme = mLexeme
        End Get
    End Property

    ''' <summary>
    ''' Filled by CR_Traduz when translation fails, as the position where the failing token starts.
    ''' </summary>
    Public ReadOnly Property CR_oPosicaoErro() As Short
        Get
            CR_oPosicaoErro = mPosErro

        End Get
    End Property

    ''' <summary>
    ''' Closes the cursor and drops it. Errors such as closing a set that is already closed are
    ''' ignored.
    ''' </summary>
    Public Sub CR_FechaSet()

        On Error Resume Next

        If Not mvarDset Is Nothing Then
            mvarDset.Close()
        End If

        mvarDset = Nothing

    End Sub

    ''' <summary>
    ''' Writes the REM_REGRA row for mCodRegra and then rewrites its source segments. pModo = 1 only
    ''' inserts (an existing row gives error 15). pModo = -1 inserts or updates. Any other value
    ''' only updates (a missing row gives error 45). mRetorno is 0 when both the row and the
    ''' segments were saved, and 2 otherwise.
    ''' </summary>
    Public Sub CR_Salva(ByVal pModo As Short)
        Dim sComando As String
        On Error GoTo fSalvaErr

        sComando = ""

        sLimpaRegErro()
        mOndeOcorreu = "Salva"

        If Not mInicializado Then
            mCodErro = 1003
            mMsgErro = "Componente não inicializado!"
            mTipoErro = crEnumTipoErro.ERRO_AVISO
            mRetorno = 2
            GoTo fSalvaExit
        End If

        If mCodRegra = "" Then
            mCodErro = 41
            mMsgErro = ""
            mTipoErro = crEnumTipoErro.ERRO_CODIGO
            mRetorno = 2
            GoTo fSalvaExit
        End If

        '.. Verifica se ja existe objeto com mesmo codigo na base
        sComando = "SELECT * FROM REM_REGRA"
        sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"

        ' Only EOF is checked. The row itself is not read.
        With R_oCnx.Execute(sComando, , 0)
            If .EOF Then
                If pModo = 1 Or pModo = -1 Then
                    ' The positional VALUES list assumes the REM_REGRA columns are, in order:
                    ' code, description and type.
                    sComando = "INSERT INTO REM_REGRA VALUES ('"
                    sComando = sComando & fEscapeAspas(mCodRegra)
                    sComando = sComando & "','" & fEscapeAspas(mDescricao) & "'," & mTipo & ")"
                Else
                    mCodErro = 45
                    mMsgErro = ""
                    mTipoErro = crEnumTipoErro.ERRO_CODIGO
                    mRetorno = 2
                    GoTo fSalvaExit
                End If
            Else
                If pModo = 1 Then
                    mCodErro = 15
                    mMsgErro = ""
                    mTipoErro = crEnumTipoErro.ERRO_CODIGO
                    mRetorno = 2
                    GoTo fSalvaExit
                Else
                    sComando = "UPDATE REM_REGRA"
                    sComando = sComando & " SET regDenominacao='" & fEscapeAspas(mDescricao) & "',"
                    sComando = sComando & " regTipo=" & mTipo
                    sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"
                End If
            End If
        End With

        R_oCnx.Execute(sComando)

        '..Salva Fonte do Objeto
        If Not fSalvaClausula(mHeader & mFonte) Then
            mRetorno = 2
        Else
            mRetorno = 0
        End If

fSalvaExit:
        sComando = ""
        Exit Sub


fSalvaErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mRetorno = 2
        Resume fSalvaExit

    End Sub
    ''' <summary>
    ''' Closes the editor form, hands the code, source and type to the translator through R_
    ''' variables, and builds the symbol table from mHeader first. It returns 0 on success and -1 on
    ''' failure. On failure it copies the details from Erro and TOKEN.
    ''' </summary>
    Public Function CR_Traduz() As Short

        On Error Resume Next

        sLimpaRegErro()

        '.. Descarrega Editor de Objeto, se estiver carregado
        Unload6(fCodObj)

        R_sCodRegra = Me.mCodRegra
        R_sBufFonte = Me.mFonte
        R_iTipoRegra = Me.mTipo

        R_sMontaTabSimb(mHeader)

        ' A run-time error raised out of the translator leaves -1, a failed translation.
        Dim iRet As Short = -1
        iRet = R_fTradutor()
        If iRet = 0 Then 'Objeto Compilado com Sucesso
            CR_Traduz = 0
        Else
            CR_Traduz = -1
            mCodErro = Erro.Codigo
            mMsgErro = Erro.Descricao
            mTipoErro = Erro.Tipo
            mOndeOcorreu = Erro.Onde
            mLexeme = TOKEN.Lexeme
            ' The token start is the read position minus the lexeme length. For example, position
            ' 20 after reading "SOMA" gives 16. A token of class 91 moves back one more place, to
            ' 15.
            mPosErro = R_iPosTexto - Len6(TOKEN.Lexeme)
            If TOKEN.Classe = 91 Then
                mPosErro = mPosErro - 1
            End If

        End If

    End Function


    ''' <summary>
    ''' Joins every REM_REGRA_FONTE segment of mCodRegra, in segment order, into pTexto. pTexto is
    ''' passed by reference, so sMoveDados can fill mFonte directly. It returns True with an empty
    ''' text when there are no segments, and False on a database error.
    ''' </summary>
    Private Function fBuscaClausula(ByRef pTexto As String) As Boolean

        Dim sComando As String
        Dim CLa As ADODB.Recordset
        On Error GoTo fBuscaClausulaErr

        sComando = "SELECT * FROM REM_REGRA_FONTE"


        sLimpaRegErro()

        fBuscaClausula = True

        sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"
        sComando = sComando & " ORDER BY regNroSegmento"

        CLa = R_oCnx.Execute(sComando, , 0)

        pTexto = ""

        Do While Not CLa.EOF
            pTexto = pTexto & "" & CLa.Fields("regTextoSegmento").Value
            CLa.MoveNext()
            DoEvents6()
        Loop


fBuscaClausulaExit:
        CLa = Nothing
        Exit Function

fBuscaClausulaErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mOndeOcorreu = "Método: fBuscaClausula"
        fBuscaClausula = False
        Resume fBuscaClausulaExit
    End Function

    ''' <summary>
    ''' Replaces all stored segments of mCodRegra with the new text. The old segments are deleted
    ''' first, then the new ones are numbered from 1. It returns False on the first error, which can
    ''' leave only part of the segments written.
    ''' </summary>
    Private Function fSalvaClausula(ByVal pTexto As String) As Boolean

        Dim sComando As String
        Dim iQtdSegs As Short
        Dim iNumSeg As Short
        Dim iTam As Integer
        Dim i As Integer
        Dim sFonte As String

        On Error GoTo fSalvaClausulaErr

        sComando = "DELETE FROM REM_REGRA_FONTE "

        sLimpaRegErro()

        fSalvaClausula = True
        sFonte = pTexto
        sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"
        R_oCnx.Execute(sComando)

        ' Length is taken before backslash escaping, and each 250-character segment is escaped on
        ' its own, so a doubled backslash never falls on a cut.
        iTam = Len6(sFonte)

        ' Empty text stores no segments at all, and the deletion above still applies.
        If iTam = 0 Then
            Exit Function
        End If

        ' This is a ceiling division. For example, 620 characters give 620 \ 250 = 2 with a
        ' remainder of 120, so there are 3 segments: 1–250, 251–500 and 501–620.
        iQtdSegs = iTam \ 250
        iNumSeg = iTam Mod 250

        If iNumSeg > 0 Then
            iQtdSegs = iQtdSegs + 1
        End If


        For i = 0 To iQtdSegs - 1
            sComando = "INSERT INTO REM_REGRA_FONTE "
            sComando = sComando & " VALUES ("
            sComando = sComando & "'" & fEscapeAspas(mCodRegra) & "',"
            sComando = sComando & (i + 1) & ","
            sComando = sComando & "'" & oDLL.CR_fCheckTexto(fEscapeBarra(Mid(sFonte, i * 250 + 1, 250))) & "')"
            R_oCnx.Execute(sComando)

        Next i

fSalvaClausulaExit:
        Exit Function

fSalvaClausulaErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mOndeOcorreu = "Método: SalvaClausula"
        fSalvaClausula = False
        Resume fSalvaClausulaExit
        Resume

    End Function

    ''' <summary>
    ''' With pTipoAtual = 0, the rule becomes type 1, but only if no RUBRICA row uses it; otherwise
    ''' it returns False with code 733. Any other value sets type 0 with no check. Only the database
    ''' row changes; mTipo keeps its value.
    ''' </summary>
    Public Function CR_AlteraTipo(ByVal pTipoAtual As Short) As Boolean

        Dim sComando As String

        On Error GoTo fAlteraTipoErr
        sComando = ""
        sLimpaRegErro()
        mOndeOcorreu = "Método: AlteraTipo"

        CR_AlteraTipo = False

        If Not mInicializado Then
            mCodErro = 1003
            mMsgErro = "Componente não inicializado!"
            mTipoErro = crEnumTipoErro.ERRO_AVISO
            Exit Function
        End If

        If pTipoAtual = 0 Then 'Tipo atual regra = Normal
            sComando = "SELECT rubCodigoRubrica FROM RUBRICA"
            sComando = sComando & " WHERE rubCodigoRegra='" & fEscapeAspas(mCodRegra) & "'"
            '... analisar a regra... se não está sendo utilizada ainda
            If R_oCnx.Execute(sComando, , 0).EOF Then
                sComando = "UPDATE REM_REGRA SET regTipo=1"
                sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"
                R_oCnx.Execute(sComando)

            Else
                mCodErro = 733
                mTipoErro = crEnumTipoErro.ERRO_CODIGO
                Exit Function
            End If


        Else
            '.. Regra é do tipo ESP ... pode alterar para normal
            sComando = "UPDATE REM_REGRA SET regTipo=0"
            sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"
            R_oCnx.Execute(sComando)

        End If

        CR_AlteraTipo = True

fAlteraTipoExit:
        Exit Function


fAlteraTipoErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        Resume fAlteraTipoExit

    End Function

    ''' <summary>
    ''' Lists the distinct rules that have a source segment containing pArgumento, either as typed
    ''' or upper-cased. The list is sorted by code. It returns the number of hits and fills
    ''' mListaPesquisa as "code - name". It returns -1 when the component is not initialised or a
    ''' query fails. Each segment is matched on its own, so text that crosses a 250-character
    ''' boundary is not found.
    ''' </summary>
    Public Function CR_Pesquisa(ByVal pArgumento As String) As Short

        Dim sComando As String
        Dim Tab As ADODB.Recordset
        Dim nItems As Short

        On Error GoTo fPesquisaErr
        sComando = ""
        sLimpaRegErro()
        mOndeOcorreu = "Método: Pesquisa"

        CR_Pesquisa = -1

        If Not mInicializado Then
            mCodErro = 1003
            mMsgErro = "Componente não inicializado!"
            mTipoErro = crEnumTipoErro.ERRO_AVISO
            Exit Function
        End If

        ' Results from the previous search are discarded. Only the placeholder at index 0 remains.
        ReDim Preserve mListaPesquisa(0)
        mListaPesquisa(0) = "*"
        nItems = 0

        sComando = "SELECT DISTINCT R.regCodRegra,R.regDenominacao "
        sComando = sComando & " FROM REM_REGRA R,REM_REGRA_FONTE RF"
        sComando = sComando & " WHERE R.regCodRegra=RF.regCodRegra"

        If mClasseBD = 0 Then
            sComando = sComando & " AND (RF.regTextoSegmento like '%" & fEscapeAspas(pArgumento) & "%'"
            sComando = sComando & " OR RF.regTextoSegmento like '%" & fEscapeAspas(UCase(pArgumento)) & "%')"
        Else
            sComando = sComando & " AND (RF.regTextoSegmento like '%" & fEscapeAspas(pArgumento) & "%'"
            sComando = sComando & " OR RF.regTextoSegmento like '%" & fEscapeAspas(UCase(pArgumento)) & "%')"
        End If

        sComando = sComando & " ORDER BY R.regCodRegra ASC"


        Tab = R_oCnx.Execute(sComando, , 0)

        Do While Not Tab.EOF
            nItems = nItems + 1
            ReDim Preserve mListaPesquisa(nItems)
            mListaPesquisa(nItems) = Tab.Fields("regCodRegra").Value & " - " & Tab.Fields("regDenominacao").Value
            Tab.MoveNext()
        Loop

        CR_Pesquisa = nItems

fPesquisaExit:
        Tab = Nothing
        Exit Function

fPesquisaErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        Resume fPesquisaExit


    End Function

    ''' <summary>
    ''' Opens the cursor over all rules ordered by code (TODAS_REGRAS), or over the single row for
    ''' mCodRegra. The first row is then loaded into the fields. mRetorno ends as 0 when a row was
    ''' loaded, 1 when there were no rows and 2 on error.
    ''' </summary>
    Public Sub CR_MontaSet(ByVal pModo As crEnumModoMontaSet)

        Dim sComando As String

        On Error GoTo fMontaSetErr
        sComando = ""
        sLimpaRegErro()
        mOndeOcorreu = "Método: MontaSet"

        If Not mInicializado Then
            mCodErro = 1003
            mMsgErro = "Componente não inicializado!"
            mTipoErro = crEnumTipoErro.ERRO_AVISO
            mRetorno = 2
            Exit Sub
        End If

        sComando = "SELECT * FROM REM_REGRA "
        If pModo = crEnumModoMontaSet.TODAS_REGRAS Then
            sComando = sComando & " ORDER BY regCodRegra ASC"
        Else
            sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"
        End If

        ' A set left open by an earlier call is closed before it is replaced.
        If Not mvarDset Is Nothing Then mvarDset.Close()
        mvarDset = R_oCnx.Execute(sComando, , 0)

        If mvarDset.EOF Then
            mRetorno = 1
        End If

        sMoveDados()

        Exit Sub

fMontaSetErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mRetorno = 2
    End Sub

    ''' <summary>
    ''' Copies the cursor's current row into the code, description and type fields. It then loads
    ''' the joined source and splits it into mHeader and mFonte. mRetorno is 1 when there is no
    ''' current row.
    ''' </summary>
    Private Sub sMoveDados()

        On Error GoTo fMoveDadosErr

        sLimpaRegErro()

        If mvarDset Is Nothing Then
            mRetorno = 1
            Exit Sub
        End If

        If mvarDset.EOF Then
            mRetorno = 1
            Exit Sub
        End If

        mCodRegra = mvarDset.Fields("regCodRegra").Value
        mDescricao = "" & mvarDset.Fields("regDenominacao").Value
        ' Joining with "0" and converting back gives a number. For example, type 1 becomes "01"
        ' and then 1.
        mTipo = 0 & mvarDset.Fields("regTipo").Value

        If Not fBuscaClausula(mFonte) Then
            mRetorno = 2
            Exit Sub
        End If

        '.. Extrai header do Objeto
        sExtraiHeader(mFonte)

        mRetorno = 0


fMoveDadosExit:
        Exit Sub

fMoveDadosErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mOndeOcorreu = "Método: MoveDados"
        mRetorno = 2
    End Sub
    ''' <summary>
    ''' The type goes back to ERRO_SISTEMA. mRetorno, mLexeme and mPosErro are left unchanged.
    ''' </summary>
    Private Sub sLimpaRegErro()

        mCodErro = 0
        mMsgErro = ""
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mOndeOcorreu = ""

    End Sub
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a SQL string literal. For example, D'AGUA
    ''' becomes D''AGUA.
    ''' </summary>
    Private Function fEscapeAspas(ByVal pTexto As String) As String

        fEscapeAspas = Replace(pTexto, "'", "''")

    End Function
    ''' <summary>
    ''' Moves to the next row and loads it. mRetorno is 1 when there is no cursor or the end has
    ''' been passed. Run-time errors are ignored.
    ''' </summary>
    Public Sub CR_LeProximo()

        On Error Resume Next

        If mvarDset Is Nothing Then
            mRetorno = 1
            Exit Sub
        End If

        mvarDset.MoveNext()

        If mvarDset.EOF Then
            mRetorno = 1
            Exit Sub
        Else
            sMoveDados()
        End If

    End Sub
    ''' <summary>
    ''' Counts all rules. It returns -1 on error. It does not check mInicializado.
    ''' </summary>
    Public Function CR_CalcNroRegs() As Integer

        Dim sComando As String
        Dim Tab As ADODB.Recordset

        On Error GoTo fCalcNroRegsErr
        sComando = "SELECT Count(*) AS C FROM REM_REGRA"

        sLimpaRegErro()

        Tab = R_oCnx.Execute(sComando, , 0)
        If Tab.EOF Then
            CR_CalcNroRegs = 0
        Else
            ' For example, a count of 12 becomes "012" and then the integer 12.
            CR_CalcNroRegs = 0 & Tab.Fields("c").Value
        End If

fCalcNroRegsExit:
        Tab = Nothing
        Exit Function

fCalcNroRegsErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mOndeOcorreu = "Método: CalcNroRegs"
        CR_CalcNroRegs = -1
        Resume fCalcNroRegsExit

    End Function

    ''' <summary>
    ''' Returns 1 when the rule exists, 0 when it does not, and -1 when the component is not
    ''' initialised or the query fails. The code is upper-cased to match how codes are stored.
    ''' </summary>
    Public Function CR_ExisteRegra(ByVal pCodRegra As String) As Short
        Dim sComando As String

        On Error GoTo fExisteRegraErr
        sComando = ""
        sLimpaRegErro()

        If Not mInicializado Then
            mCodErro = 1003
            mMsgErro = "Componente não inicializado!"
            mTipoErro = crEnumTipoErro.ERRO_AVISO
            CR_ExisteRegra = -1
            Exit Function
        End If


        sComando = "SELECT regCodRegra "
        sComando = sComando & " FROM  REM_REGRA "
        sComando = sComando & " WHERE regCodRegra ='" & fEscapeAspas(UCase(pCodRegra)) & "'"

        With R_oCnx.Execute(sComando, , 0)
            If .EOF Then
                CR_ExisteRegra = 0
            Else
                CR_ExisteRegra = 1
            End If
        End With

fExisteRegraExit:
        Exit Function

fExisteRegraErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        CR_ExisteRegra = -1
        Resume fExisteRegraExit

    End Function
    ''' <summary>
    ''' Refuses with code 1005 while any RUBRICA row references the rule, and the message gives that
    ''' count. Otherwise it deletes the rule's row, its source segments and its SIS_CODEXEC rows.
    ''' mRetorno is 0 on success and 2 otherwise.
    ''' </summary>
    Public Sub CR_Exclui()

        Dim sComando As String
        Dim Tab As ADODB.Recordset

        On Error GoTo fExcluiErr
        sComando = ""
        sLimpaRegErro()
        mOndeOcorreu = "Método: Exclui"

        If Not mInicializado Then
            mCodErro = 1003
            mMsgErro = "Componente não inicializado!"
            mTipoErro = crEnumTipoErro.ERRO_AVISO
            mRetorno = 2
            Exit Sub
        End If

        '.. Impede exclusao de objetos vinculados a rubricas
        sComando = "SELECT Count(rubCodigoRubrica) as C FROM RUBRICA"
        sComando = sComando & " WHERE rubCodigoRegra='" & fEscapeAspas(mCodRegra) & "'"
        Tab = R_oCnx.Execute(sComando, , 0)
        If Not Tab.EOF Then
            If 0 & Tab.Fields("c").Value <> 0 Then
                mCodErro = 1005
                mMsgErro = "Regra não pode ser excluída porque está vinculada a " & Tab.Fields("c").Value & " Rubrica(s)!"
                mTipoErro = crEnumTipoErro.ERRO_AVISO
                mRetorno = 2
                GoTo fExcluiExit
            End If
        End If

        '.. Exclui efetivamente da tabela 
        sComando = "DELETE FROM REM_REGRA "
        sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"
        R_oCnx.Execute(sComando)

        sComando = "DELETE FROM REM_REGRA_FONTE "
        sComando = sComando & " WHERE regCodRegra='" & fEscapeAspas(mCodRegra) & "'"
        R_oCnx.Execute(sComando)

        sComando = "DELETE FROM SIS_CODEXEC  "
        sComando = sComando & " WHERE CodRegra='" & fEscapeAspas(mCodRegra) & "'"
        R_oCnx.Execute(sComando)


        mRetorno = 0

fExcluiExit:
        Tab = Nothing
        Exit Sub

fExcluiErr:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = crEnumTipoErro.ERRO_SISTEMA
        mRetorno = 2

    End Sub

    ''' <summary>
    ''' Treats the text up to and including the first "}" as the header, stored upper-cased. The
    ''' source resumes two characters after the brace, which skips a line break. For example, "{A}"
    ''' followed by vbCrLf and then "X=1" gives the header "{A}" and the source "X=1". Empty text
    ''' gives an empty header and an empty source.
    ''' </summary>
    Private Sub sExtraiHeader(ByVal pFonte As String)

        Dim sCab As String = ""
        Dim i As Integer = 1
        Dim iTam As Integer = Len6(pFonte)
        Dim cAux As String = ""

        Do While cAux <> "}" And i <= iTam

            cAux = UCase(Mid(pFonte, i, 1))
            sCab = sCab & cAux
            i = i + 1
        Loop

        If sCab = "" Then
            i = 1
        Else
            i = i + 2
        End If

        mHeader = sCab
        mFonte = Mid(pFonte, i, iTam)

    End Sub

    ''' <summary>
    ''' Doubles every backslash, but only for database class 3; any other class gets the text back
    ''' unchanged. For example, "A\B" becomes "A\\B". On error it returns the input without
    ''' escaping.
    ''' </summary>
    Private Function fEscapeBarra(ByVal pFonte As String) As String

        Dim iTam As Integer
        Dim i As Integer
        Dim sAux As String
        Dim sFonteAux As String
        Dim sFonte As String

        On Error GoTo fEscapeBarraErr
        sAux = ""
        sFonteAux = ""
        sFonte = pFonte

        If mClasseBD <> 3 Then
            Return sFonte
        End If

        iTam = Len6(pFonte)
        i = 1
        sAux = ""
        sFonteAux = ""
        For i = 1 To iTam
            sAux = Mid(pFonte, i, 1)
            Select Case sAux
                Case "\"
                    sAux = sAux & "\"

            End Select

            sFonteAux = sFonteAux & sAux

            DoEvents6()

        Next i

        Return sFonteAux

fEscapeBarraErr:
        Return sFonte

    End Function

    ''' <summary>
    ''' Each instance assigns a new connection object to R_oCnx, which is not a field of this class.
    ''' </summary>
    Private Sub Class_Initialize_VB6()

        R_oCnx = New ADODB.Connection
        VisualBasic6_Support.EnsureVB6LibraryInitialization()
    End Sub
    ''' <summary>
    ''' Closes the connection only if it is open, then releases it and oCodObj. The cursor reference
    ''' is dropped without being closed. All errors are ignored.
    ''' </summary>
    Private Sub Class_Terminate_VB6()

        On Error Resume Next

        mvarDset = Nothing

        If R_oCnx.State <> ADODB.ObjectStateEnum.adStateClosed Then
            R_oCnx.Close()
        End If

        R_oCnx = Nothing
        oCodObj = Nothing
        mInicializado = False

    End Sub

    Public Sub New()
        MyBase.New()

        ' mClasseBD starts at -1 so that CR_Inicializa cannot succeed until a database class has
        ' been chosen.
        mInicializado = False
        mClasseBD = -1
        mStrConexao = ""
        mDescricao = ""
        mCodRegra = ""
        mFonte = ""
        mHeader = ""
        mMsgErro = ""
        mOndeOcorreu = ""
        mLexeme = ""

        Class_Initialize_VB6()

    End Sub

    ''' <summary>
    ''' Runs the same teardown as Class_Terminate_VB6, then stops finalisation.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)

        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' The disposing flag is not consulted. Both paths run the same teardown.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        Class_Terminate_VB6()
    End Sub

End Class
