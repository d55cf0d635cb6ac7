' Plays the payroll program's part: imports a rule file, saves, reads back and translates each
' rule, then shows the object code of the last rule translated.
' Usage: Example.exe "<connection string>" <rule file>
Imports System.Windows.Forms
Imports CRLDR80
Imports CRLib80

Module Program

    Function Main(ByVal args() As String) As Integer
        Using editor As New CREditorLDR()
            editor.CR_iStrConexao = args(0)
            editor.CR_iClasseBD = 3
            If Not editor.CR_Inicializa() Then
                Console.WriteLine("connection failed: " & editor.CR_oCodErro & " " & editor.CR_oMsgErro)
                Return 1
            End If

            Dim codigos As New List(Of String)
            ' The first call opens the file and reads its first rule. Every later call switches to
            ' multiple mode, so the editor reads the next rule from the file that the last call
            ' left open.
            Dim modo As crEnumModoImportRegra = crEnumModoImportRegra.MODO_IMPORT_REGRA_UNICA
            Do
                Dim ret As Short = editor.CR_ExtraiRegra(args(1), modo)
                modo = crEnumModoImportRegra.MODO_IMPORT_REGRA_MULTIPLA
                ' CR_ExtraiRegra gives 0 when it reads a rule, 1 at the end of the file and -1 on
                ' failure. Only 0 goes on to save the rule and record its code.
                If ret = 1 Then Exit Do
                If ret = -1 Then
                    Console.WriteLine("import failed: " & editor.CR_oCodErro & " " & editor.CR_oMsgErro)
                    Exit Do
                End If
                ' Mode -1 saves a new rule or updates an existing one; modes 1 and 0 would fail on
                ' one of the two cases. CR_oRetorno is 0 on success.
                editor.CR_Salva(-1)
                Console.WriteLine("imported " & editor.CR_aCodRegra & " - " & editor.CR_aDescricao & ", saved: " & editor.CR_oRetorno)
                codigos.Add(editor.CR_aCodRegra)
            Loop

            Dim ultima As String = ""
            For Each codigo As String In codigos
                editor.CR_aCodRegra = codigo
                ' Only this rule is loaded into the set before translating, and CR_FechaSet closes
                ' the set after each pass, whatever the result.
                editor.CR_MontaSet(crEnumModoMontaSet.REGRA_ATUAL)
                If editor.CR_Traduz() = 0 Then
                    Console.WriteLine(codigo & ": ok")
                    ultima = codigo
                Else
                    Console.WriteLine(codigo & ": error " & editor.CR_oCodErro & " " & editor.CR_oMsgErro &
                                      " at '" & editor.CR_oLexeme & "', position " & editor.CR_oPosicaoErro)
                End If
                editor.CR_FechaSet()
            Next
            Console.WriteLine("rules in the database: " & editor.CR_CalcNroRegs())

            If ultima <> "" Then
                editor.CR_iRSDLigado = True
                editor.CR_ShowAssembly(ultima)
                ' If CR_ShowAssembly leaves a form open, running the message loop on it keeps the
                ' program alive until the user closes that form.
                If Application.OpenForms.Count > 0 Then Application.Run(Application.OpenForms(0))
            End If
        End Using
        Return 0
    End Function

End Module
