' Stand-in for Microsoft SQL Server, which AhoraConexion reaches through System.Data.SqlClient: a
' small TDS 7.4 server on a loopback port that hands every statement on to MariaDB through
' MySqlConnector, one MariaDB session per client connection.
' Usage: SqlServer <TDS port> <MariaDB host> <MariaDB port>
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Programa
    Sub Main(args As String())
        ' The client sends varchar parameters in the code page of the collation the server announces.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim oEscucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oEscucha.Start()
        Console.WriteLine("TDS on port " & args(0) & ", handing on to MariaDB at " & args(1) & ":" & args(2))
        Do
            Dim oSesion As New Sesion(oEscucha.AcceptTcpClient(), args(1), CInt(args(2)))
            Dim oHilo As New Thread(AddressOf oSesion.Atiende) With {.IsBackground = True}
            oHilo.Start()
        Loop
    End Sub
End Module
