' Loads, inserts and deletes rows of the SIS_CODEXEC table through an ADO connection supplied via
' BD, and also offers lookups into REGINTERNO, RUBRICA and ESTRUT_CAMPO_USUARIO. The columns of
' one row are mirrored in the private mobj fields. MontaSet opens an ordered set and copies its
' first row into those fields, LeProximo steps forward and copies the next row, and GeraCodigo
' inserts the current field values as a new row. The SIS_CODEXEC operations report through
' Retorno: 0 means success, 1 means no more rows, and 2 means an error whose details are placed in
' CodErro, MsgErro, TipoErro and OndeOcorreu.
Option Strict Off
Option Explicit On

Friend Class oCodObjeto
	Implements System.IDisposable
	''' <summary>
	''' Created empty by the constructor and replaced whenever BD is assigned; every query in this
	''' class runs on it.
	''' </summary>
	Private mvarCn As ADODB.Connection
	''' <summary>
	''' The set opened by MontaSet and walked by LeProximo and sMoveDados. It is closed before each
	''' reopen and on Dispose.
	''' </summary>
	Private mvarDset As ADODB.Recordset
	Private mvarRetorno As Short
	''' <summary>
	''' When True, MontaSet reads the rows of every rule instead of only those for CodRegra.
	''' </summary>
	Private mvarTotalSet As Boolean
	Private mvarTipoBanco As Short
	Private mvarNroRegs As Integer
	Private mobjCodRegra As String = ""
	Private mobjLinha As Short
	Private mobjRotulo As String = ""
	Private mobjCodOp As Short
	Private mobjOper1 As Short
	Private mobjOper2 As Short
	Private mobjAux1 As Short
	Private mobjAux2 As Short
	Private mobjConst As String = ""
	Private mobjDesvio As Short
	Private mobjLinFonte As Short
	''' <summary>
	''' The error fields are written only on failure, so after a later success they still hold the
	''' last failure's values.
	''' </summary>
	Private mCodErro As Integer
	Private mMsgErro As String = ""
	Private mTipoErro As CRLib80.crEnumTipoErro
	Private mOndeOcorreu As String = ""
    Public Property CodRegra() As String
        Get
            CodRegra = mobjCodRegra
        End Get
        Set(ByVal Value As String)
            mobjCodRegra = Value
        End Set
    End Property

    Public Property Linha() As Short
        Get
            Linha = mobjLinha
        End Get
        Set(ByVal Value As Short)
            mobjLinha = Value
        End Set
    End Property

    Public Property Rotulo() As String
        Get
            Rotulo = mobjRotulo
        End Get
        Set(ByVal Value As String)
            mobjRotulo = Value
        End Set
    End Property

    Public Property CodOp() As Short
        Get
            CodOp = mobjCodOp
        End Get
        Set(ByVal Value As Short)
            mobjCodOp = Value
        End Set
    End Property

    Public Property Oper1() As Short
        Get
            Oper1 = mobjOper1
        End Get
        Set(ByVal Value As Short)
            mobjOper1 = Value
        End Set
    End Property

    Public Property Oper2() As Short
        Get
            Oper2 = mobjOper2
        End Get
        Set(ByVal Value As Short)
            mobjOper2 = Value
        End Set
    End Property

    Public Property Aux1() As Short
        Get
            Aux1 = mobjAux1
        End Get
        Set(ByVal Value As Short)
            mobjAux1 = Value
        End Set
    End Property

    Public Property Aux2() As Short
        Get
            Aux2 = mobjAux2
        End Get
        Set(ByVal Value As Short)
            mobjAux2 = Value
        End Set
    End Property

    Public Property Constante() As String
        Get
            Constante = mobjConst
        End Get
        Set(ByVal Value As String)
            mobjConst = Value
        End Set
    End Property

    Public Property Desvio() As Short
        Get
            Desvio = mobjDesvio
        End Get
        Set(ByVal Value As Short)
            mobjDesvio = Value
        End Set
    End Property

    Public Property LinFonte() As Short
        Get
            LinFonte = mobjLinFonte
        End Get
        Set(ByVal Value As Short)
            mobjLinFonte = Value
        End Set
    End Property

    Public ReadOnly Property CodErro() As Integer
        Get
            CodErro = mCodErro
        End Get
    End Property
    Public ReadOnly Property MsgErro() As String
        Get
            MsgErro = mMsgErro
        End Get
    End Property
    Public ReadOnly Property TipoErro() As CRLib80.crEnumTipoErro
        Get
            TipoErro = mTipoErro
        End Get
    End Property
    Public ReadOnly Property OndeOcorreu() As String
        Get
            OndeOcorreu = mOndeOcorreu
        End Get
    End Property

    Public Property BD() As ADODB.Connection
        Get
            BD = mvarCn
        End Get
        Set(ByVal Value As ADODB.Connection)
            mvarCn = Value
            ' Assigning a connection switches MontaSet to reading all rules. To filter by
            ' CodRegra, set TotalSet to False after BD, not before.
            mvarTotalSet = True
        End Set
    End Property
    Public ReadOnly Property Retorno() As Short
        Get
            Retorno = mvarRetorno
        End Get
    End Property
    Public ReadOnly Property NroRegistros() As Integer
        Get
            NroRegistros = mvarNroRegs
        End Get
    End Property
    Public WriteOnly Property TotalSet() As Boolean
        Set(ByVal Value As Boolean)
            mvarTotalSet = Value
        End Set
    End Property
	''' <summary>
	''' Returns the numeric part of the internal register code, or -1 when it is not found or the
	''' query fails. As a side effect it stores the register's data type in R_Ldr.R_iRITipo, which
	''' is also -1 in both failure cases.
	''' </summary>
	Public Function BuscaRI(ByVal pLexeme As String) As Short
		On Error GoTo LErro
		Dim mSql As String
		Dim lRegistro As ADODB.Recordset
		
		mSql = "SELECT * FROM REGINTERNO "
		' Single quotes are doubled so that a lexeme containing one stays inside the SQL string
		' literal.
		mSql = mSql & " WHERE rgiCodigo='" & Replace(pLexeme, "'", "''") & "'"
		lRegistro = mvarCn.Execute(mSql, , 0)
		If lRegistro.EOF Then
			BuscaRI = -1
			R_Ldr.R_iRITipo = -1
		Else
            ' The number is read from the third character onward, so a stored code "RI15" gives
            ' 15. Val returns 0 when that part is not numeric.
            BuscaRI = Val(Mid(CStr(lRegistro.Fields("rgiCodigo").Value), 3))
			R_Ldr.R_iRITipo = Val(lRegistro.Fields("rgiTipoDado").Value)
		End If
LSai: 
		lRegistro = Nothing
		Exit Function
		
LErro: 
		BuscaRI = -1
		R_Ldr.R_iRITipo = -1
		Resume LSai
	End Function
	''' <summary>
	''' Only pay items of company code '000' are checked, whatever company the caller is working
	''' with.
	''' </summary>
	Public Function ExisteRubrica(ByVal pRubCod As Short) As Boolean
        On Error Resume Next

        Dim mSql As String
        Dim lRegistro As ADODB.Recordset

        mSql = "SELECT * FROM RUBRICA "

        ExisteRubrica = False
        mSql = mSql & " WHERE rubCodEmpresa ='000'"
        mSql = mSql & " AND rubCodigoRubrica = " & CStr(pRubCod)

        lRegistro = mvarCn.Execute(mSql, , 0)

        ' A failed query leaves no set, and the pay item counts as not found.
        If Not lRegistro Is Nothing AndAlso lRegistro.EOF = False Then
            ExisteRubrica = True
        End If

        lRegistro = Nothing
    End Function
	''' <summary>
	''' Returns 0 and fills rTipo and rTam from the user field's definition. Returns -1 when the
	''' field number is missing or the query fails. On a missing row both ByRef outputs are left
	''' untouched; on an error both are set to 0.
	''' </summary>
	Public Function GetTipoCmpUsr(ByVal pNroCampo As Short, ByRef rTipo As Short, ByRef rTam As Short) As Short
		On Error GoTo LErro
		
		Dim mSql As String
		Dim lRegistro As ADODB.Recordset
		
		mSql = "SELECT * FROM ESTRUT_CAMPO_USUARIO"
		mSql = mSql & " WHERE ecuUsuNroSeql=" & CStr(pNroCampo)
		lRegistro = mvarCn.Execute(mSql, , 0)
		If lRegistro.EOF Then
			GetTipoCmpUsr = -1
		Else
			
			' The stored type codes are translated: 1 becomes 2, 2 becomes 1, and 3 becomes 0. Any
			' other code leaves rTipo as the caller passed it.
			Select Case lRegistro.Fields("ecuUsuTipoCampo").Value
				Case 1
					rTipo = 2
				Case 2
					rTipo = 1
				Case 3
					rTipo = 0
			End Select
			
			rTam = lRegistro.Fields("ecuUsuTamanhoCampo").Value
			
			GetTipoCmpUsr = 0
		End If
LSai: 
		lRegistro = Nothing
		Exit Function
		
LErro: 
		GetTipoCmpUsr = -1
		rTipo = 0
		rTam = 0
		Resume LSai
	End Function
	Public WriteOnly Property TipoBanco() As Short
		Set(ByVal nValor As Short)
			mvarTipoBanco = nValor
		End Set
	End Property
	''' <summary>
	''' Opens the rule's code lines ordered by NroLinha and copies the first row into the
	''' properties. Retorno is 1 when no rows exist.
	''' </summary>
	Public Sub MontaSet()
		On Error GoTo LErro
		
		Dim mSql As String
        mSql = "SELECT * " & " FROM SIS_CODEXEC"
		
		mOndeOcorreu = "Método: MontaSet"
        ' Closing the previous set first lets MontaSet be called again on the same object without
        ' leaving a recordset open.
        If Not mvarDset Is Nothing Then mvarDset.Close()
        mvarDset = Nothing

        If Not (mvarTotalSet) Then
			' The rule code is upper-cased here, as GeraCodigo and RemoveObjeto also do, so that
			' mixed-case input still matches the stored rows.
			mSql = mSql & " WHERE CodRegra='" & UCase(Replace(mobjCodRegra, "'", "''")) & "'"
		End If
		mSql = mSql & " ORDER BY NroLinha"

        mvarDset = mvarCn.Execute(mSql, , 0)

		' On an empty result the properties keep whatever values they held before.
		If mvarDset.EOF Then
			mvarRetorno = 1
			Exit Sub
		End If
		Call sMoveDados()
		
		Exit Sub
LErro: 
		mCodErro = Err.Number
		mMsgErro = Err.Description
		mTipoErro = CRLib80.crEnumTipoErro.crTipoErroSys
		mvarRetorno = 2
	End Sub
	''' <summary>
	''' Builds a literal INSERT from the current property values, so every property should be set
	''' before each call. The line number and rule code are not checked for duplicates here.
	''' </summary>
	Public Sub GeraCodigo()
		On Error GoTo LErro
		
		Dim mSql As String
		mSql = "INSERT INTO SIS_CODEXEC"
        mSql = mSql & "(CodRegra,NroLinha,Rotulo,CodOp,"
        mSql = mSql & "Oper1,Oper2,Aux1,Aux2,Constante,Desvio,LinFonte)"
        mSql = mSql & " VALUES "
		mSql = mSql & "('" & UCase(Replace(mobjCodRegra, "'", "''"))
		mSql = mSql & "'," & mobjLinha
		mSql = mSql & ",'" & Replace(mobjRotulo, "'", "''")
		mSql = mSql & "'," & mobjCodOp
		mSql = mSql & "," & mobjOper1
		mSql = mSql & "," & mobjOper2
		mSql = mSql & "," & mobjAux1
		mSql = mSql & "," & mobjAux2
		' The constant text goes through CR_fCheckTexto rather than the quote doubling applied to
		' the rule code and label.
		mSql = mSql & ",'" & R_Ldr.oDLL.CR_fCheckTexto(mobjConst)
		mSql = mSql & "'," & mobjDesvio
		mSql = mSql & "," & mobjLinFonte & ")"
		
		mvarCn.Execute(mSql, , ADODB.CommandTypeEnum.adCmdUnspecified)
		mvarRetorno = 0
		
		Exit Sub
LErro: 
		mCodErro = Err.Number
		mMsgErro = Err.Description
		mTipoErro = CRLib80.crEnumTipoErro.crTipoErroSys
		mOndeOcorreu = "Método: GeraCodigo"
		mvarRetorno = 2
	End Sub
	''' <summary>
	''' Copies the current row into the properties. A Null column becomes 0 for numeric fields and
	''' an empty string for text fields, so callers never see Null.
	''' </summary>
	Private Sub sMoveDados()
		On Error GoTo LErro
		
		If mvarDset Is Nothing Then
			mvarRetorno = 1
			Exit Sub
		End If
		If mvarDset.EOF Then
			mvarRetorno = 1
			Exit Sub
		End If
		
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("CodRegra").Value) Then
			mobjCodRegra = ""
		Else
			mobjCodRegra = mvarDset.Fields("CodRegra").Value
		End If
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("NroLinha").Value) Then
			mobjLinha = 0
		Else
			mobjLinha = mvarDset.Fields("NroLinha").Value
		End If
		' Concatenating with an empty string turns a Null label into "" without a separate null
		' test.
		mobjRotulo = "" & mvarDset.Fields("Rotulo").Value
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("CodOp").Value) Then
			mobjCodOp = 0
		Else
			mobjCodOp = mvarDset.Fields("CodOp").Value
		End If
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("Oper1").Value) Then
			mobjOper1 = 0
		Else
			mobjOper1 = mvarDset.Fields("Oper1").Value
		End If
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("Oper2").Value) Then
			mobjOper2 = 0
		Else
			mobjOper2 = mvarDset.Fields("Oper2").Value
		End If
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("Aux1").Value) Then
			mobjAux1 = 0
		Else
			mobjAux1 = mvarDset.Fields("Aux1").Value
		End If
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("Aux2").Value) Then
			mobjAux2 = 0
		Else
			mobjAux2 = mvarDset.Fields("Aux2").Value
		End If
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("Constante").Value) Then
			mobjConst = ""
		Else
			mobjConst = mvarDset.Fields("Constante").Value
		End If
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("Desvio").Value) Then
			mobjDesvio = 0
		Else
			mobjDesvio = mvarDset.Fields("Desvio").Value
		End If
		If VBLibrary.VB6VariantMethods.IsNull6(mvarDset.Fields("LinFonte").Value) Then
			mobjLinFonte = 0
		Else
			mobjLinFonte = mvarDset.Fields("LinFonte").Value
		End If
		mvarRetorno = 0
		
		Exit Sub
LErro: 
		mCodErro = Err.Number
		mMsgErro = Err.Description
		mTipoErro = CRLib80.crEnumTipoErro.crTipoErroSys
		mOndeOcorreu = "Método: MoveDados"
		mvarRetorno = 2
	End Sub
	''' <summary>
	''' Deletes every code line of the given rule. Retorno is 0 even when no rows matched.
	''' </summary>
	Public Sub RemoveObjeto(ByVal pRegra As String)
		On Error GoTo LErro
		
		Dim mSql As String
		mSql = "DELETE FROM SIS_CODEXEC"
		mSql = mSql & " WHERE CodRegra='" & UCase(Replace(pRegra, "'", "''")) & "'"
		
		mvarCn.Execute(mSql, , ADODB.CommandTypeEnum.adCmdUnspecified)
		mvarRetorno = 0
		
		Exit Sub
LErro: 
		mCodErro = Err.Number
		mMsgErro = Err.Description
		mTipoErro = CRLib80.crEnumTipoErro.crTipoErroSys
		mOndeOcorreu = "Método: RemoveObjeto"
		mvarRetorno = 2
		
	End Sub
	''' <summary>
	''' Requires a prior MontaSet. At the end of the set Retorno becomes 1 and the properties keep
	''' the last row's values, which callers use as the loop's stop signal.
	''' </summary>
	Public Sub LeProximo()
		On Error Resume Next
		
		If mvarDset Is Nothing Then
			mvarRetorno = 1
			Exit Sub
		End If
		
		mvarDset.MoveNext()
		If mvarDset.EOF Then
			mvarRetorno = 1
			Exit Sub
		End If
		
		Call sMoveDados()
	End Sub
	Private Sub Class_Initialize_VB6()
		On Error Resume Next
		
		mvarCn = New ADODB.Connection
		mvarDset = Nothing
	End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_VB6()
    End Sub
    Private Sub Class_Terminate_VB6()
		On Error Resume Next
		
		If Not mvarDset Is Nothing Then
			mvarDset.Close()
		End If
		mvarDset = Nothing
	End Sub
    ''' <summary>
    ''' Only the recordset is closed here; the connection assigned through BD is not closed by this
    ''' class.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Class_Terminate_VB6()
    End Sub
End Class
