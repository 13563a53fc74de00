' Wraps one SQL Server connection built from the server, database, user and optional password
' properties. Conectar must succeed first, because every execution and query method uses the
' connection it opens. Stored procedures report success through their integer return value, which
' is captured as @Retorno. Low-severity server messages arrive through OnInfoMessage into a shared
' text field. That field is cleared before each procedure call and then folded into the error text
' that callers receive through ByRef aErr.
Imports System.Data.SqlClient

Public Class AhoraConexion
    ''' <summary>
    ''' The single live connection; Conectar replaces it, and Desconectar closes it but keeps the
    ''' object.
    ''' </summary>
    Private pCn As SqlConnection
    Private pDA As System.Data.OleDb.OleDbDataAdapter
    Private pSrv As String
    Private pBD As String
    Private pUsr As String
    Private pPass As String
    Private pIdEmpresa As Integer
    Private pIdEmpleado As Integer
    ''' <summary>
    ''' Server messages gathered by OnInfoMessage for the procedure call in progress.
    ''' </summary>
    Private InfoMessage As String
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(aServidor As String, aBaseDatos As String, aUsuario As String, aClave As String)
        pSrv = aServidor
        pBD = aBaseDatos
        pUsr = aUsuario
        pPass = aClave
    End Sub
    Public Property Servidor() As String
        Get
            Return pSrv
        End Get
        Set(ByVal value As String)
            pSrv = value
        End Set
    End Property

    Public Property BasedeDatos() As String
        Get
            Return pBD
        End Get
        Set(ByVal value As String)
            pBD = value
        End Set
    End Property

    Public Property Usuario() As String
        Get
            Return pUsr
        End Get
        Set(ByVal value As String)
            pUsr = value
        End Set
    End Property

    Public Property Clave() As String
        Get
            Return pPass
        End Get
        Set(ByVal value As String)
            pPass = value
        End Set
    End Property

    Public ReadOnly Property SqlConnection() As SqlConnection
        Get
            Return pCn
        End Get
    End Property

    ''' <summary>
    ''' Reads the application setting IdEmpresa, not the pIdEmpresa field.
    ''' </summary>
    Public ReadOnly Property IdDelegacion() As Integer
        Get
            Return My.Settings.IdEmpresa
        End Get
    End Property

    Public ReadOnly Property IdEmpresa() As Integer
        Get
            Return pIdEmpresa
        End Get
    End Property

    Public ReadOnly Property IdEmpleado() As Integer
        Get
            Return pIdEmpleado
        End Get
    End Property

    ''' <summary>
    ''' Returns True with aErr untouched on success; any validation, construction or Open failure
    ''' returns False with only that exception's message in aErr.
    ''' </summary>
    Public Function Conectar(ByRef aErr As String) As Boolean
        Dim lConexion As String
        Dim lRet As Boolean
        Try
            'Validamos que esten los parametros
            If IsBlank(pSrv) Then Throw New Exception("No se especifico ningun servidor")
            If IsBlank(pBD) Then Throw New Exception("No se especifico ninguna base de datos")
            If IsBlank(pUsr) Then Throw New Exception("No se especifico ningun Usuario")
            ' With server S, database D, user U and password P this yields "data source = S;
            ' initial catalog = D; user id = U;  password = P"; a blank password leaves the key
            ' out entirely.
            lConexion = ("data source = " + pSrv + "; initial catalog = " + pBD + "; user id = " + pUsr + "; ")
            If Not IsBlank(pPass) Then
                lConexion = lConexion + " password = " + pPass
            End If

            'Cerramos la conexion si esta abierta
            If pCn IsNot Nothing Then
                pCn.Close()
                pCn = Nothing
            End If
            'Abrimos la conexion
            pCn = New SqlConnection(lConexion)
            If (pCn Is Nothing) Then
                Throw New Exception("Error al crear la conexion")
            End If
            pCn.Open()
            ' The handler is attached after Open, so messages sent while opening are not captured.
            AddHandler pCn.InfoMessage, AddressOf OnInfoMessage

            lRet = True
        Catch ex As Exception
            aErr = ex.Message
            lRet = False
        End Try
        Return lRet
    End Function

    Public Function Desconectar(ByRef aErr As String) As Boolean
        Try
            If (Not pCn Is Nothing) Then
                pCn.Close()
                RemoveHandler pCn.InfoMessage, AddressOf OnInfoMessage
            End If
            Desconectar = True
        Catch ex As Exception
            aErr = ex.Message
            Desconectar = False
        End Try
    End Function

    ''' <summary>
    ''' Element 0 of the caller's array is overwritten with the return-value parameter, so callers
    ''' must reserve that slot. Because the same parameter objects are added, callers can read
    ''' output values from the array afterwards.
    ''' </summary>
    Public Function EjecutaStoredProcedure(ByVal aProcedimiento As String, ByRef lParam As SqlClient.SqlParameter(), ByRef aErr As String) As Boolean
        Dim lCmd As SqlCommand = Nothing
        Try
            'Validaciones

            Dim lCont As Integer
            If pCn Is Nothing Then Throw New Exception("La conexion no esta establecida")
            If (pCn.State <> ConnectionState.Open) Then Throw New Exception("La conexion no esta abierta")

            lParam(0) = New SqlClient.SqlParameter("@Retorno", SqlDbType.Int)
            lParam(0).Direction = ParameterDirection.ReturnValue

            lCmd = New SqlCommand()
            lCmd.CommandType = CommandType.StoredProcedure
            lCmd.CommandText = aProcedimiento
            lCmd.Connection = pCn
            ' A timeout of 0 makes ADO.NET wait indefinitely for the procedure.
            lCmd.CommandTimeout = 0 'Sin tiempo
            lCmd.Parameters.AddRange(lParam)

            InfoMessage = Nothing
            Try
                lCmd.ExecuteNonQuery()
            Catch oEx As SqlException
                ' Messages are joined with newlines; with an empty aErr and errors "A" and "B" the
                ' result is "A", newline, "B".
                For lCont = 0 To oEx.Errors.Count - 1
                    If aErr Is Nothing OrElse aErr.Length = 0 Then
                        aErr = oEx.Errors(lCont).Message
                    Else
                        aErr += vbNewLine & oEx.Errors(lCont).Message
                    End If
                Next
            End Try

            ' SQL Server returns 0 from a procedure that has no explicit RETURN, so only an
            ' explicit nonzero return counts as success. Zero falls through to the error text and
            ' the function's default False.
            If (CInt(lParam(0).Value) <> 0) Then
                Return True
            Else
                If (IsBlank(InfoMessage)) Then
                    aErr = "Error al Ejecutar el procedimiento " & aProcedimiento & vbNewLine & aErr
                Else
                    aErr = InfoMessage & vbNewLine & aErr
                End If
            End If
        Catch ex As Exception
            ' Nested exceptions are flattened with one dash per depth, giving "X", then "- Y",
            ' then "-- Z", and the result is appended to any text already in aErr.
            Dim lMensage As String = ex.Message

            Dim lInterior As Exception = ex.InnerException
            Dim xNivel As Integer = 1
            While lInterior IsNot Nothing
                lMensage = (lMensage & vbNewLine & New String("-"c, xNivel) & " ") + lInterior.Message
                lInterior = lInterior.InnerException
                xNivel += 1
            End While

            aErr += vbNewLine & lMensage

            Return False
        Finally
            If lCmd IsNot Nothing Then
                ' Clearing detaches the parameters, so the caller's SqlParameter objects can be
                ' added to another command later.
                lCmd.Parameters.Clear()
                lCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends only the return-value parameter and keeps the default command timeout.
    ''' </summary>
    Public Function EjecutaStoredProcedure(ByVal aProcedimiento As String, ByRef aErr As String) As Boolean
        Dim lCmd As SqlCommand = Nothing
        Dim lParam(0) As SqlClient.SqlParameter
        Try
            'Validaciones
            Dim Cont As Integer
            If pCn Is Nothing Then Throw New Exception("La conexion no esta establecida")
            If (pCn.State <> ConnectionState.Open) Then Throw New Exception("La conexion no esta abierta")

            lParam(0) = New SqlClient.SqlParameter("@Retorno", SqlDbType.Int)
            lParam(0).Direction = ParameterDirection.ReturnValue

            lCmd = New SqlCommand()
            lCmd.CommandType = CommandType.StoredProcedure
            lCmd.CommandText = aProcedimiento
            lCmd.Connection = pCn
            lCmd.Parameters.Add(lParam(0))

            InfoMessage = Nothing
            Try
                lCmd.ExecuteNonQuery()
            Catch oEx As SqlException
                For Cont = 0 To oEx.Errors.Count - 1
                    ' Every message, including the first, is prefixed with a newline.
                    aErr += vbNewLine & oEx.Errors(Cont).Message
                Next
            End Try
            ' Any captured info message replaces aErr and yields False even when the procedure
            ' returned nonzero.
            If Not IsBlank(InfoMessage) Then
                aErr = InfoMessage
                InfoMessage = Nothing
            Else
                If CInt(lParam(0).Value) <> 0 Then
                    Return True
                Else
                    aErr = "Error al Ejecutar el procedimiento " & aProcedimiento & aErr
                End If
            End If
        Catch ex As Exception
            ' Unlike the other overload, aErr is overwritten here rather than appended to.
            aErr = ex.Message
            Return False
        Finally
            If lCmd IsNot Nothing Then
                lCmd.Parameters.Clear()
                lCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Does not check the connection state; a failure appends to aErr and returns the default
    ''' False.
    ''' </summary>
    Public Function ExecuteSql(ByVal aSql As String, Optional ByRef aErr As String = Nothing) As Boolean
        Dim lCmd As SqlCommand = Nothing
        Try

            lCmd = New SqlCommand(aSql, pCn) : lCmd.CommandType = CommandType.Text
            ' ExecuteNonQuery returns -1 for statements that affect no rows count, such as DDL, so
            ' those also give True.
            Return lCmd.ExecuteNonQuery <> 0  'El ExecuteNonQuery() devuelve el Numero de Filas Afectadas
        Catch ex As Exception
            aErr = aErr & vbNewLine & ex.Message
        Finally
            If Not lCmd Is Nothing Then
                lCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reports Closed when Conectar has never created a connection.
    ''' </summary>
    Public Function Estado() As ConnectionState
        If (pCn IsNot Nothing) Then
            Return pCn.State
        Else
            Return ConnectionState.Closed
        End If
    End Function

    ''' <summary>
    ''' Reads the row for the current delegation node, or the shared row stored with IdDelegacion
    ''' -1. With node 3 and rows for 3 and -1, the descending order puts 3 first. Missing rows make
    ''' ToString fail on Nothing, and any error returns "".
    ''' </summary>
    Public Function DameValorParametro(ByVal aParametro As String) As String
        Try
            Dim lSQL As String = "SELECT TOP 1 * FROM Lornevan_Configuracion " & _
                                 " WHERE Parametro=" & SharedUtils.SQLString(aParametro) & _
                                 " AND IdDelegacion IN (" & General.DameValorNodo("IdDelegacion") & ",-1) " & _
                                 "Order by IdDelegacion Desc"
            Return DameValorCampo(lSQL, "Valor").ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the first result table, or Nothing with aErr set when the connection is not open,
    ''' the query fails, or no result set is produced.
    ''' </summary>
    Public Function OpenDataTable(ByVal aSQL As String, Optional ByRef aErr As String = Nothing) As DataTable
        Dim lDA As SqlDataAdapter = Nothing
        Dim lCmd As SqlCommand = Nothing
        Try
            'Validaciones
            If pCn Is Nothing Then Throw New Exception("La conexion no esta establecida")
            If (pCn.State <> ConnectionState.Open) Then Throw New Exception("La conexion no esta abierta")

            lCmd = New SqlCommand
            lCmd.Connection = pCn
            lCmd.CommandText = aSQL
            lCmd.CommandTimeout = 0 '    Sin tiempo
            lDA = New SqlDataAdapter(lCmd)

            Dim lDS As New DataSet
            lDA.Fill(lDS)
            Return lDS.Tables(0)
        Catch ex As Exception
            aErr = ex.Message
            Return Nothing
        Finally
            If lDA IsNot Nothing Then lDA.Dispose()
            If lCmd IsNot Nothing Then lCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row. An empty aCampo selects the first column, DBNull becomes "", and
    ''' no rows returns Nothing.
    ''' </summary>
    Public Function DameValorCampo(ByVal aSql As String, Optional ByVal aCampo As String = "") As Object
        Dim lCmd As SqlCommand = Nothing
        Dim lDR As SqlDataReader = Nothing

        Try
            'Validaciones
            If pCn Is Nothing Then Throw New Exception("La conexion no esta establecida")
            If (pCn.State <> ConnectionState.Open) Then Throw New Exception("La conexion no esta abierta")

            lCmd = New SqlCommand
            lCmd.Connection = pCn
            lCmd.CommandText = aSql
            lDR = lCmd.ExecuteReader
            If lDR.Read Then
                If IsBlank(aCampo) Then
                    If IsDBNull(lDR(0)) Then
                        Return ""
                    Else
                        Return lDR(0)
                    End If
                Else
                    If IsDBNull(lDR.Item(aCampo)) Then
                        Return ""
                    Else
                        Return lDR.Item(aCampo)
                    End If
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Errors are rethrown as a new Exception carrying only the message, so the original
            ' type and inner exception are not passed on.
            Throw New Exception(ex.Message)
        Finally
            ' Closing the reader frees the connection for the next command, since it runs without
            ' multiple active result sets.
            If lDR IsNot Nothing Then lDR.Close()
            If lCmd IsNot Nothing Then lCmd.Dispose()
            lDR = Nothing
            lCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' SqlClient raises this for informational messages such as PRINT output.
    ''' </summary>
    Private Sub OnInfoMessage(ByVal sender As Object, ByVal args As SqlInfoMessageEventArgs)
        If args.Errors.Count > 0 Then
            For lCont As Integer = 0 To args.Errors.Count - 1
                If (Not IsBlank(InfoMessage)) Then
                    InfoMessage += vbNewLine
                End If
                ' Each message becomes "procedure : message" and is appended; each procedure call
                ' starts from none.
                InfoMessage += args.Errors(lCont).Procedure + " : " + args.Errors(lCont).Message
            Next
        End If
    End Sub

    ''' <summary>
    ''' OrElse short-circuits, so ToString is reached only for non-null values. Whitespace-only
    ''' strings do not count as blank.
    ''' </summary>
    Private Function IsBlank(ByVal aValue As Object) As Boolean
        Return IsDBNull(aValue) OrElse IsNothing(aValue) OrElse aValue.ToString() = ""
    End Function
End Class
