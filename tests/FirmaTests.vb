Imports System.Security.Cryptography.X509Certificates

''' <summary>The certificate dialog, with two certificates of the user's "MY" store.</summary>
Public Class FirmaTests
    Inherits Entorno
    Implements IDisposable

    ' "Firma Vigente", valid until 2099, and "Firma Caducada", expired in 2021.
    Private ReadOnly pCertificados As X509Certificate2() = {
        New X509Certificate2(Convert.FromBase64String("MIIBQTCB6KADAgECAgEBMAoGCCqGSM49BAMCMBgxFjAUBgNVBAMMDUZpcm1hIFZpZ2VudGUwIBcNMjQwMTAxMDAwMDAwWhgPMjA5OTAxMDEwMDAwMDBaMBgxFjAUBgNVBAMMDUZpcm1hIFZpZ2VudGUwWTATBgcqhkjOPQIBBggqhkjOPQMBBwNCAAS2c1/WtnzQKWxAfMAswFPRK1ARDZnEjjgbRaH2Om/3JaK5iEpN+KOIdiVpg02Jqxw53iNmIObVG/1XgxBvyZXVoyEwHzAdBgNVHQ4EFgQUYcJNm0lNH3IQy9I7BMwXYG2P2gcwCgYIKoZIzj0EAwIDSAAwRQIga/5zpV+gAT+bzcqHwHGdImDr/SoR0paY+9jLN0lxjmoCIQC3RmeOP4s9aZ//tfI7EfAEAF9mSUnvFbajPwfsSYe+vw==")),
        New X509Certificate2(Convert.FromBase64String("MIIBQjCB6KADAgECAgEBMAoGCCqGSM49BAMCMBkxFzAVBgNVBAMMDkZpcm1hIENhZHVjYWRhMB4XDTIwMDEwMTAwMDAwMFoXDTIxMDEwMTAwMDAwMFowGTEXMBUGA1UEAwwORmlybWEgQ2FkdWNhZGEwWTATBgcqhkjOPQIBBggqhkjOPQMBBwNCAATxwcAlP6wLfJSpZFvPts9PRJwAfnDA4SKL8e8bTOwSdYcaIOjwvXCoppaFjq6adJ6QCafmIO44MY6Nmvj7WptJoyEwHzAdBgNVHQ4EFgQUl3Pj13JJRag/ZtOQDFRzzJ5/Z8wwCgYIKoZIzj0EAwIDSQAwRgIhALtFiAQknlNEHqnTsbdlwH2MweiECE4pop7I54IYxceBAiEAx55RMtH1rt0hA1SWWbRlpK3zy5vLM1gPZVMHQnHYv40="))}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so both certificates are added to the current
    ''' user's personal store before every test, and Dispose removes them again afterwards.
    ''' </summary>
    Public Sub New()
        Almacen(Sub(s) s.AddRange(New X509Certificate2Collection(pCertificados)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Almacen(Sub(s) s.RemoveRange(New X509Certificate2Collection(pCertificados)))
    End Sub

    ''' <summary>
    ''' Opens the store for writing, applies the change, and closes it again.
    ''' </summary>
    Private Shared Sub Almacen(aCambio As Action(Of X509Store))
        Dim oStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        oStore.Open(OpenFlags.ReadWrite)
        aCambio(oStore)
        oStore.Close()
    End Sub

    ' Opens the dialog for a company, as Editar does, and hands it to aAccion.
    Private Shared Function Dialogo(aIdEmpresa As Integer, aAccion As Action(Of Seleccion_Firma)) As List(Of String)
        ' Dialogos must exist before Carga, because Carga shows the dialog modally and returns
        ' only once it is closed. Until then the timer hands the dialog to aAccion and records any
        ' message boxes.
        Using oDialogos As New Dialogos With {.Accion = Sub(f) aAccion(CType(f, Seleccion_Firma))}
            Dim oFirma As New Seleccion_Firma
            ' Each dialog gets its own new connection, just as the configuration window's Editar
            ' does.
            oFirma.Carga(Conecta(), aIdEmpresa)
            Return oDialogos.Mensajes
        End Using
    End Function

    Private Shared Sub Elige(aFirma As Seleccion_Firma, aNombre As String)
        ' Single throws unless exactly one row carries the name. Setting a cell of that row makes
        ' it the current row that the buttons act on.
        aFirma.grdFirmas.CurrentCell = aFirma.grdFirmas.Rows.Cast(Of DataGridViewRow)().Single(Function(r) r.Cells("Firma").Value.Equals(aNombre)).Cells(0)
    End Sub

    <Fact>
    Sub Lista_los_certificados_del_usuario()
        Dim lFilas As New List(Of Object())
        Dialogo(1, Sub(f)
                       lFilas.AddRange(f.grdFirmas.Rows.Cast(Of DataGridViewRow)().Select(Function(r) {r.Cells("Caducidad").Value, r.Cells("Firma").Value}))
                       ' Closing is needed here, or Carga would never return.
                       f.cmdCerrar.PerformClick()
                   End Sub)
        ' The expiry column holds dates, and each certificate's expiry year is checked against its
        ' name.
        Assert.Contains(lFilas, Function(r) r(1).Equals("Firma Vigente") AndAlso CDate(r(0)).Year = 2099)
        Assert.Contains(lFilas, Function(r) r(1).Equals("Firma Caducada") AndAlso CDate(r(0)).Year = 2021)
    End Sub

    <Fact>
    Sub Vincular_enlaza_el_certificado_y_avisa_si_esta_caducado()
        ' This action never clicks cmdCerrar, so the call can only return because Asignar closes
        ' the dialog itself.
        Dim lMensajes = Dialogo(1, Sub(f)
                                       Elige(f, "Firma Caducada")
                                       f.CmdAsignar.PerformClick()
                                   End Sub)
        ' For an expired certificate the warning is the only message box, answered Yes, and the
        ' link is still stored.
        Assert.StartsWith("Firma: ¡Atención!" & vbNewLine & "Este certificado está caducado.", lMensajes.Single())
        Assert.Equal("Firma Caducada", Valor("SELECT Certificado FROM vEmpresa_Certificados WHERE IdEmpresa = @p0", 1))

        lMensajes = Dialogo(1, Sub(f)
                                   Elige(f, "Firma Vigente")
                                   f.CmdAsignar.PerformClick()
                               End Sub)
        ' For a valid certificate the only box is the confirmation naming both the certificate and
        ' the company, and the Yes answer links them.
        Assert.Equal("Firma: ¿Deseas vincular la firma ""Firma Vigente"" a la empresa ""Empresa Uno""?", lMensajes.Single())
        Assert.Equal("Firma Vigente", Valor("SELECT Certificado FROM vEmpresa_Certificados WHERE IdEmpresa = @p0", 1))

        ' With no row chosen it asks for one.
        Dim oFallo As Exception = Nothing
        lMensajes = Dialogo(1, Sub(f)
                                   f.grdFirmas.CurrentCell = Nothing
                                   ' With no current cell, Asignar shows a warning instead of
                                   ' throwing and leaves the dialog open, so the action closes it.
                                   oFallo = Record.Exception(Sub() f.CmdAsignar.PerformClick())
                                   f.cmdCerrar.PerformClick()
                               End Sub)
        Assert.Null(oFallo)
        Assert.Equal("Selección: Debes de seleccionar una firma", lMensajes.Single())
    End Sub

    <Fact>
    Sub Desvincular_quita_el_certificado_enlazado()
        ' Company 2 starts linked to "Antigua", so Borrar asks for confirmation, the answer is
        ' Yes, and the link becomes NULL.
        Assert.StartsWith("Firma: ¿Deseas desvincular la firma Antigua", Dialogo(2, Sub(f) f.btnBorrar.PerformClick()).Single())
        Assert.IsType(Of DBNull)(Valor("SELECT Certificado FROM vEmpresa_Certificados WHERE IdEmpresa = @p0", 2))

        ' A second Borrar finds nothing linked, warns, and leaves the dialog open, so the action
        ' closes it.
        Assert.Equal("Selección: No existe firma vinculada a esta empresa", Dialogo(2, Sub(f)
                                                                                             f.btnBorrar.PerformClick()
                                                                                             f.cmdCerrar.PerformClick()
                                                                                         End Sub).Single())
    End Sub
End Class
