Imports System.Text.RegularExpressions

''' <summary>The manual send, through the mail server that stubs/start.sh runs.</summary>
Public Class ProcesosTests
    Inherits Entorno

    ' The Maildir where the mail server keeps what it receives.
    Private Shared ReadOnly Buzon As String = Path.Combine(If(Environment.GetEnvironmentVariable("ERP_DATA"),
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "erp-standins")), "mail", "new")

    ''' <summary>
    ''' Drives Procesos._MandaEmail as a non-service run against the configured database, then
    ''' checks the mail that reaches the Maildir and the rows left in the pending and error tables.
    ''' Manda builds a new Procesos on each call, so calls share only database rows and the Maildir.
    ''' Ruta supplies the file paths stored in those rows. The second test calls Manda repeatedly,
    ''' so its error count builds up across calls.
    ''' </summary>
    Private Shared Function Manda(Optional aClave As String = "efactura") As Boolean
        Return New Procesos With {.EsServicio = False, .Server = General.DameValorNodo("Server"), .BBDD = General.DameValorNodo("BBDD"),
                                  .User = General.DameValorNodo("User"), .Password = aClave}._MandaEmail()
    End Function

    ' A path as a Windows user writes it.
    Private Shared Function Ruta(aNombre As String) As String
        ' Creates the temp folder if needed and turns every slash into a backslash, so the stored
        ' path has Windows form on any platform.
        Return Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "procesos")).FullName, aNombre).Replace("/", "\")
    End Function

    <Fact>
    Sub Manda_cada_pendiente_a_sus_direcciones_con_su_adjunto()
        ' The files must exist before the send, because row 102 is pointed at them below.
        File.WriteAllText(Ruta("cuerpo.txt"), "Adjuntamos la factura.")
        File.WriteAllText(Ruta("factura.pdf"), "%PDF-1.4")
        Valor("UPDATE Envios_Mail_Pendientes SET EMail_CCO = @p0, FicheroDocumento = @p1, FicheroEmail = @p2 WHERE IdDocObjeto = @p3",
              "oculto@example.com; otro.oculto@example.com", Ruta("factura.pdf"), Ruta("cuerpo.txt"), 102)
        ' Snapshot of the Maildir, so that only messages from this send are compared.
        Dim lAntes As String() = Directory.GetFiles(Buzon)

        Assert.True(Manda())

        ' Messages are keyed by Subject, and ToDictionary throws if two share one. For example,
        ' 101, 102 and 201 must give three distinct subjects.
        Dim lCorreos = Directory.GetFiles(Buzon).Except(lAntes).Select(AddressOf File.ReadAllText).
            ToDictionary(Function(m) Regex.Match(m, "^Subject: (.*?)\r?$", RegexOptions.Multiline).Groups(1).Value)
        Assert.Equal({"Factura 101", "Factura 102", "Pedido 201"}, lCorreos.Keys.OrderBy(Function(k) k))
        Dim sCorreo As String = lCorreos("Factura 102")
        Assert.Matches("(?m)^To: dos@example.com\r?$", sCorreo)
        Assert.Matches("(?m)^Cc: cc@example.com\r?$", sCorreo)
        Assert.Matches("(?m)^X-RcptTo: .*oculto@example.com, otro.oculto@example.com", sCorreo)
        Assert.Contains("Adjuntamos la factura.", sCorreo)
        Assert.Contains("name=factura.pdf", sCorreo)
        ' A full success leaves no pending rows.
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM Envios_Mail_Pendientes")))
    End Sub

    <Fact>
    Sub Un_envio_fallido_queda_pendiente_y_suma_sus_intentos()
        ' A missing attachment forces row 201 to fail.
        Valor("UPDATE Envios_Mail_Pendientes SET FicheroDocumento = @p0 WHERE IdDocObjeto = @p1", Ruta("no-existe.pdf"), 201)
        Const Intentos As String = "SELECT Numero FROM Envios_Mail_Pendientes_Errores WHERE Objeto = @p0 AND IdDocObjeto = @p1"

        Assert.False(Manda())
        Assert.Equal(201, Valor("SELECT IdDocObjeto FROM Envios_Mail_Pendientes"))
        Assert.Equal(1, Valor(Intentos, "PEDIDOS", 201))
        Assert.Contains("no-existe.pdf", Valor("SELECT Descrip FROM Envios_Mail_Pendientes_Errores WHERE IdDocObjeto = @p0", 201).ToString())

        ' The row is still pending, so a retry raises Numero from 1 to 2.
        Assert.False(Manda())
        Assert.Equal(2, Valor(Intentos, "PEDIDOS", 201))

        ' A different password also returns False.
        Assert.False(Manda("otra"))
    End Sub
End Class
