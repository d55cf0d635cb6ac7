' The maker's shared library CRLib80, as the component uses it: its enums and CRBiblioteca.
Namespace Global.CRLib80

    Public Enum crEnumTipoErro
        ' A run-time error; the code is Err.Number.
        ERRO_SISTEMA = 0
        crTipoErroSys = 0
        crErrVBLang = 0
        ' One of the component's or the translator's numbered errors.
        ERRO_CODIGO = 1
        crErrSistema = 1
        ' A warning, such as 1001 to 1006.
        ERRO_AVISO = 2
    End Enum

    Public Enum crEnumModoImportRegra
        ' Opens the file and reads its first rule.
        MODO_IMPORT_REGRA_UNICA = 0
        ' Reads the next rule of the file that the last call left open.
        MODO_IMPORT_REGRA_MULTIPLA = 1
    End Enum

    Public Enum crEnumModoMontaSet
        TODAS_REGRAS = 0
        ' Only the rule in CR_aCodRegra.
        REGRA_ATUAL = 1
    End Enum

    Public Class CRBiblioteca

        ''' <summary>Makes a text safe inside a quoted SQL literal: D'AGUA becomes D''AGUA.</summary>
        Public Function CR_fCheckTexto(ByVal pTexto As String) As String
            Return Replace(pTexto, "'", "''")
        End Function

        ''' <summary>True for one upper-case letter A to Z.</summary>
        Public Function CR_fIsLetra(ByVal pCar As String) As Boolean
            Return Len(pCar) = 1 AndAlso pCar >= "A" AndAlso pCar <= "Z"
        End Function

        ''' <summary>True for one digit 0 to 9.</summary>
        Public Function CR_fIsDigito(ByVal pCar As String) As Boolean
            Return Len(pCar) = 1 AndAlso pCar >= "0" AndAlso pCar <= "9"
        End Function

        ''' <summary>True for a valid day/month/year date: 31/12/2020 yes, 31/02/2020 no.</summary>
        Public Function CR_fIsDate(ByVal pTexto As String) As Boolean
            Dim partes() As String = Split(pTexto, "/")
            If UBound(partes) <> 2 Then Return False
            For Each parte As String In partes
                If parte = "" OrElse Not IsNumeric(parte) OrElse parte Like "*[!0-9]*" Then Return False
            Next
            Dim dia As Integer = CInt(partes(0)), mes As Integer = CInt(partes(1)), ano As Integer = CInt(partes(2))
            If mes < 1 OrElse mes > 12 OrElse ano < 1 OrElse ano > 9999 Then Return False
            Return dia >= 1 AndAlso dia <= Date.DaysInMonth(ano, mes)
        End Function

    End Class

End Namespace
