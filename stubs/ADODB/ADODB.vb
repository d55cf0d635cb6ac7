' Stand-in for Microsoft's ADO (ActiveX Data Objects), a COM library not to be had here: the members
' that CRLDR80 calls, each handed on to MySqlConnector against MariaDB.
Imports MySqlConnector

Namespace ADODB

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum CommandTypeEnum
        adCmdUnspecified = -1
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Private mCnx As MySqlConnection

        Public Property ConnectionTimeout As Integer = 15
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

        Public ReadOnly Property State As ObjectStateEnum
            Get
                If mCnx IsNot Nothing AndAlso mCnx.State = System.Data.ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
                Return ObjectStateEnum.adStateClosed
            End Get
        End Property

        ''' <summary>Opens the connection string as the caller gives it; an open connection refuses.</summary>
        Public Sub Open(ByVal ConnectionString As String)
            If State = ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("The connection is already open.")
            mCnx = New MySqlConnection(ConnectionString)
            mCnx.Open()
        End Sub

        ''' <summary>Runs the command and returns its rows; a statement without rows gives a set at EOF.</summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Using cmd As New MySqlCommand(CommandText, mCnx)
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    Dim rs As New Recordset(rd)
                    RecordsAffected = rd.RecordsAffected
                    Return rs
                End Using
            End Using
        End Function

        Public Sub Close()
            mCnx.Close()
            mCnx = Nothing
        End Sub
    End Class

    Public Class Field
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal pValue As Object)
            Value = pValue
        End Sub
    End Class

    ''' <summary>The rows of one command, read whole as a client-side cursor does.</summary>
    Public Class Recordset
        Private ReadOnly mColunas As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mLinhas As New List(Of Object())
        Private mPos As Integer

        Friend Sub New(ByVal rd As MySqlDataReader)
            For i As Integer = rd.FieldCount - 1 To 0 Step -1
                mColunas(rd.GetName(i)) = i
            Next
            While rd.Read()
                Dim linha(rd.FieldCount - 1) As Object
                rd.GetValues(linha)
                mLinhas.Add(linha)
            End While
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return mPos >= mLinhas.Count
            End Get
        End Property

        ''' <summary>The column of the current row; a name matches in any case.</summary>
        Public ReadOnly Property Fields(ByVal Name As String) As Field
            Get
                If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
                Return New Field(mLinhas(mPos)(mColunas(Name)))
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
            mPos += 1
        End Sub

        Public Sub Close()
            mLinhas.Clear()
            mPos = 0
        End Sub
    End Class

End Namespace
