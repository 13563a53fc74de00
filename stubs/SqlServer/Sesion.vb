' Part of the SQL Server stand-in: one client connection and its own MariaDB session. It answers
' PRELOGIN without encryption, logs in to MariaDB with LOGIN7's user, password and database, runs
' SQL batches, and runs RPC requests (sp_executesql, or a MariaDB routine whose integer result
' is the return status).
Imports System.Net.Sockets
Imports MySqlConnector

''' <summary>
''' Reads each client message, dispatches on its type and answers it with one Respuesta. The MariaDB
''' connection opened at login serves every later batch and RPC of this client until the client
''' closes or the login fails.
''' </summary>
Class Sesion
    Private Const TAMANO_PAQUETE As Integer = 4096
    Private ReadOnly pCliente As TcpClient
    Private ReadOnly pFlujo As NetworkStream
    Private ReadOnly pServidor As String
    Private ReadOnly pPuerto As Integer
    Private pBD As MySqlConnection

    Sub New(aCliente As TcpClient, aServidor As String, aPuerto As Integer)
        pCliente = aCliente
        pFlujo = aCliente.GetStream()
        pServidor = aServidor
        pPuerto = aPuerto
    End Sub

    Sub Atiende()
        Try
            Dim lTipo As Byte, lDatos As Byte() = Nothing
            Do While LeeMensaje(lTipo, lDatos)
                ' Message types other than these four get no answer here, unlike SQL Server, which
                ' answers attention and transaction manager requests.
                Select Case lTipo
                    Case &H12 : Prelogin()
                    Case &H10 : If Not Login(lDatos) Then Exit Do
                    Case &H1 : Lote(lDatos)
                    Case &H3 : Rpc(lDatos)
                End Select
            Loop
        Catch ex As IOException
        Finally
            pBD?.Dispose()
            pCliente.Close()
        End Try
    End Sub

    ' One client message, which may come in several packets.
    Private Function LeeMensaje(ByRef aTipo As Byte, ByRef aDatos As Byte()) As Boolean
        Dim lMensaje As New MemoryStream, lCabecera(7) As Byte
        Try
            Do
                pFlujo.ReadExactly(lCabecera)
                aTipo = lCabecera(0)
                Dim lCuerpo(lCabecera(2) * 256 + lCabecera(3) - 9) As Byte
                pFlujo.ReadExactly(lCuerpo)
                lMensaje.Write(lCuerpo)
            Loop Until (lCabecera(1) And 1) = 1
        Catch ex As EndOfStreamException
            Return False
        End Try
        aDatos = lMensaje.ToArray()
        Return True
    End Function

    Private Sub Prelogin()
        ' VERSION 11.0.2100, ENCRYPTION not supported, INSTOPT 0, MARS off.
        Dim lOpciones As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                  11, 0, 8, &H34, 0, 0, 2, 0, 0}
        Dim r As New Respuesta
        r.Bytes(lOpciones)
        r.Envia(pFlujo, TAMANO_PAQUETE)
    End Sub

    Private Function Login(aDatos As Byte()) As Boolean
        Dim lClave As Byte() = aDatos.Skip(BitConverter.ToUInt16(aDatos, 44)).Take(BitConverter.ToUInt16(aDatos, 46) * 2).
            Select(Function(b) CByte((((b Xor &HA5) << 4) And &HF0) Or ((b Xor &HA5) >> 4))).ToArray()
        Dim lBaseDatos As String = Cadena(aDatos, 68)
        Dim r As New Respuesta
        Try
            pBD = New MySqlConnection(New MySqlConnectionStringBuilder With {
                .Server = pServidor, .Port = CUInt(pPuerto), .UserID = Cadena(aDatos, 40), .Password = Encoding.Unicode.GetString(lClave),
                .Database = lBaseDatos, .Pooling = False, .ConvertZeroDateTime = True}.ConnectionString)
            pBD.Open()
        Catch ex As MySqlException
            r.Mensaje(Respuesta.TOKEN_ERROR, 18456, 14, ex.Message, "")
            r.Done(Respuesta.TOKEN_DONE, Respuesta.DONE_ERROR, 0, 0)
            r.Envia(pFlujo, TAMANO_PAQUETE)
            Return False
        End Try

        r.EnvChange(1, lBaseDatos, "master")
        r.Token(&HE3, Sub(t)
                          t.B(7)
                          t.B(Respuesta.Colacion.Length)
                          t.Bytes(Respuesta.Colacion)
                          t.B(0)
                      End Sub)
        ' LOGINACK: TDS 7.4, server version 11.0.2100.
        r.Token(&HAD, Sub(t)
                          t.B(1)
                          t.Bytes({&H74, 0, 0, 4})
                          t.BVarchar("Microsoft SQL Server")
                          t.Bytes({11, 0, 8, &H34})
                      End Sub)
        ' The packet size is always 4096, whatever LOGIN7 asks for, where SQL Server grants the
        ' requested size within its limits.
        r.EnvChange(4, TAMANO_PAQUETE.ToString(), TAMANO_PAQUETE.ToString())
        r.Done(Respuesta.TOKEN_DONE, 0, 0, 0)
        r.Envia(pFlujo, TAMANO_PAQUETE)
        Return True
    End Function

    ' A LOGIN7 string: its offset and length in characters stand at aPos.
    Private Shared Function Cadena(aDatos As Byte(), aPos As Integer) As String
        Return Encoding.Unicode.GetString(aDatos, BitConverter.ToUInt16(aDatos, aPos), BitConverter.ToUInt16(aDatos, aPos + 2) * 2)
    End Function

    Private Sub Lote(aDatos As Byte())
        Dim lPos As Integer = BitConverter.ToInt32(aDatos, 0)
        Dim lSQL As String = Encoding.Unicode.GetString(aDatos, lPos, aDatos.Length - lPos)
        Dim r As New Respuesta
        Try
            Ejecuta(r, Traduce(lSQL), New List(Of MySqlParameter), Respuesta.TOKEN_DONE)
        Catch ex As Exception
            r = New Respuesta
            r.Mensaje(Respuesta.TOKEN_ERROR, Numero(ex), 16, ex.Message, "")
            r.Done(Respuesta.TOKEN_DONE, Respuesta.DONE_ERROR, 0, 0)
        End Try
        r.Envia(pFlujo, TAMANO_PAQUETE)
    End Sub

    Private Sub Rpc(aDatos As Byte())
        Dim lPos As Integer = BitConverter.ToInt32(aDatos, 0)
        Dim lLargo As Integer = BitConverter.ToUInt16(aDatos, lPos)
        Dim lNombre As String
        If lLargo = &HFFFF Then
            ' Procedure 10 is sp_executesql.
            lNombre = If(BitConverter.ToUInt16(aDatos, lPos + 2) = 10, "sp_executesql", "proc" & BitConverter.ToUInt16(aDatos, lPos + 2))
            lPos += 4
        Else
            lNombre = Nombre(Encoding.Unicode.GetString(aDatos, lPos + 2, lLargo * 2))
            lPos += 2 + lLargo * 2
        End If
        lPos += 2

        Dim lParametros As New List(Of MySqlParameter)
        Do While lPos < aDatos.Length AndAlso aDatos(lPos) <> &H80 AndAlso aDatos(lPos) <> &HFF
            lParametros.Add(Parametro(aDatos, lPos))
        Loop

        Dim r As New Respuesta
        Try
            Dim lEstado As Integer = 0
            If lNombre.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                ' @stmt, then the declarations of the parameters, then their values.
                Ejecuta(r, Traduce(lParametros(0).Value.ToString()), lParametros.Skip(2).ToList(), Respuesta.TOKEN_DONEINPROC)
            Else
                lEstado = Rutina(r, lNombre, lParametros)
            End If
            r.B(&H79)
            r.I32(lEstado)
            r.Done(Respuesta.TOKEN_DONEPROC, 0, 0, 0)
        Catch ex As Exception
            r = New Respuesta
            r.Mensaje(Respuesta.TOKEN_ERROR, Numero(ex), 16, ex.Message, lNombre)
            r.Done(Respuesta.TOKEN_DONEPROC, Respuesta.DONE_ERROR, 0, 0)
        End Try
        r.Envia(pFlujo, TAMANO_PAQUETE)
    End Sub

    ' Runs a MariaDB routine with the parameters in the order they came: a function's result is the
    ' return status; a procedure's result sets go back as they are. Its warnings go back as info
    ' messages under its name.
    Private Function Rutina(r As Respuesta, aNombre As String, aParametros As List(Of MySqlParameter)) As Integer
        Dim lTipo As Object
        Using lCmd As New MySqlCommand("SELECT ROUTINE_TYPE FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_NAME = @Nombre", pBD)
            lCmd.Parameters.AddWithValue("@Nombre", aNombre)
            lTipo = lCmd.ExecuteScalar()
        End Using
        ' SQL Server gives this message error number 2812, but Numero turns this exception into
        ' 50000.
        If lTipo Is Nothing Then Throw New Exception("Could not find stored procedure '" & aNombre & "'.")

        For i As Integer = 0 To aParametros.Count - 1
            aParametros(i).ParameterName = "@p" & i
        Next
        Dim lLlamada As String = "`" & aNombre & "`(" & String.Join(", ", aParametros.Select(Function(p) p.ParameterName)) & ")"
        Dim lEstado As Integer = 0
        If lTipo.ToString() = "FUNCTION" Then
            Using lCmd As New MySqlCommand("SELECT " & lLlamada, pBD)
                lCmd.Parameters.AddRange(aParametros.ToArray())
                lEstado = Convert.ToInt32(lCmd.ExecuteScalar())
            End Using
        Else
            Ejecuta(r, "CALL " & lLlamada, aParametros, Respuesta.TOKEN_DONEINPROC)
        End If

        Using lCmd As New MySqlCommand("SHOW WARNINGS", pBD), lLector As MySqlDataReader = lCmd.ExecuteReader()
            While lLector.Read()
                r.Mensaje(Respuesta.TOKEN_INFO, lLector.GetInt32(1), 0, lLector.GetString(2), aNombre)
            End While
        End Using
        Return lEstado
    End Function

    ' Runs SQL in MariaDB and writes its result sets and its row count.
    Private Sub Ejecuta(r As Respuesta, aSQL As String, aParametros As List(Of MySqlParameter), aTokenDone As Byte)
        Dim lFilas As Integer
        Using lCmd As New MySqlCommand(aSQL, pBD)
            lCmd.Parameters.AddRange(aParametros.ToArray())
            Using lLector As MySqlDataReader = lCmd.ExecuteReader()
                Do
                    If lLector.FieldCount > 0 Then
                        Dim lColumnas = r.Columnas(lLector)
                        Dim n As Integer = 0
                        While lLector.Read()
                            r.Fila(lColumnas, lLector)
                            n += 1
                        End While
                        ' 0xC1: a SELECT, whose count ExecuteNonQuery leaves out.
                        r.Done(aTokenDone, Respuesta.DONE_MORE Or Respuesta.DONE_COUNT, &HC1, n)
                    End If
                Loop While lLector.NextResult()
                lFilas = lLector.RecordsAffected
            End Using
        End Using
        r.Done(aTokenDone, If(lFilas >= 0, Respuesta.DONE_COUNT, 0), 0, Math.Max(lFilas, 0))
    End Sub

    ' One RPC parameter: name, status, TYPE_INFO and value, for the types the program sends:
    ' int, datetime, varchar and nvarchar.
    Private Shared Function Parametro(aDatos As Byte(), ByRef aPos As Integer) As MySqlParameter
        Dim lNombre As String = Encoding.Unicode.GetString(aDatos, aPos + 1, aDatos(aPos) * 2)
        ' The status byte is skipped, so an output parameter is sent as an input, and its value
        ' never comes back in a RETURNVALUE token as SQL Server would send it.
        aPos += 1 + aDatos(aPos) * 2 + 1
        Dim lTipo As Byte = aDatos(aPos)
        Dim oValor As Object = DBNull.Value
        Select Case lTipo
            Case &H26, &H6F ' INTN, DATETIMEN
                Dim n As Integer = aDatos(aPos + 2)
                aPos += 3
                If n > 0 Then
                    If lTipo = &H26 Then
                        oValor = If(n = 4, BitConverter.ToInt32(aDatos, aPos), BitConverter.ToInt64(aDatos, aPos))
                    Else
                        ' Days since 1900, then three-hundredths of a second.
                        oValor = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(aDatos, aPos)).AddMilliseconds(Math.Round(BitConverter.ToInt32(aDatos, aPos + 4) / 0.3))
                    End If
                    aPos += n
                End If
            Case &HA7, &HE7 ' varchar, nvarchar: maximum length and collation, then length and bytes.
                Dim n As Integer = BitConverter.ToUInt16(aDatos, aPos + 8)
                aPos += 10
                If n <> &HFFFF Then
                    oValor = If(lTipo = &HE7, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(aDatos, aPos, n)
                    aPos += n
                End If
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & lTipo.ToString("X2") & " of " & lNombre)
        End Select
        Return New MySqlParameter(lNombre, oValor)
    End Function

    Private Shared Function Numero(ex As Exception) As Integer
        ' MariaDB's error numbers go to the client as they are, not as SQL Server's numbers for
        ' the same conditions.
        Return If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000)
    End Function
End Class
