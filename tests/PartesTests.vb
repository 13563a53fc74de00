Imports System.IO.Compression
Imports Newtonsoft.Json

''' <summary>The public calls of the program's parts.</summary>
Public Class PartesTests
    Inherits Entorno

    <Fact>
    Sub Cifra_y_descifra_simple_y_doble()
        Dim oCifrado As New LORNEVANCifrado, sCifrado As String = "", sTexto As String = ""
        ' The final False selects the single form. With this input and key the output is the fixed
        ' string checked here.
        Assert.True(oCifrado.LORNEVANCifrar("A", "K", 0, sCifrado, False))
        Assert.Equal("76", sCifrado)

        ' A text with "ñ" and a space survives a single-form round trip.
        Assert.True(oCifrado.LORNEVANCifrar("Contraseña 1", "clave", 0, sCifrado, False))
        Assert.True(oCifrado.LORNEVANDescifrar(sCifrado, "clave", sTexto, False))
        Assert.Equal("Contraseña 1", sTexto)

        ' Leaving out the last argument gives the double form. Its output ends with the number
        ' that the test derives from the third argument, and Descifrar in the same form reverses
        ' it.
        Assert.True(oCifrado.LORNEVANCifrar("Contraseña 1", "clave", 5, sCifrado))
        Assert.EndsWith(CStr((5 * 1000 Xor 971977) + 100000000), sCifrado)
        Assert.True(oCifrado.LORNEVANDescifrar(sCifrado, "clave", sTexto))
        Assert.Equal("Contraseña 1", sTexto)
    End Sub

    <Fact>
    Sub SQLString_e_IsNull()
        ' SQLString wraps a value in quotes and doubles any apostrophe, while DBNull and Nothing
        ' give "" with no quotes. IsNull returns the fallback for DBNull or Nothing.
        Assert.Equal("'O''Brien'", SharedUtils.SQLString("O'Brien"))
        Assert.Equal("", SharedUtils.SQLString(DBNull.Value))
        Assert.Equal("", SharedUtils.SQLString(Nothing))
        Assert.Equal("x", SharedUtils.IsNull(DBNull.Value, "x"))
        Assert.Equal("7", SharedUtils.IsNull(7, "x"))
        Assert.Equal(3, SharedUtils.IsNull(Nothing, 3))
        Assert.Equal(2.5, SharedUtils.IsNull(2.5, 0.0))
    End Sub

    ' A fresh folder, as a Windows user writes its path.
    Private Shared Function Carpeta(aNombre As String) As String
        Dim sCarpeta As String = Path.Combine(Path.GetTempPath(), aNombre)
        ' Any folder left by an earlier run is removed, so each test starts empty.
        If Directory.Exists(sCarpeta) Then Directory.Delete(sCarpeta, True)
        ' The path is returned with backslashes, matching the "\"-joined paths that the tests
        ' build and compare against.
        Return Directory.CreateDirectory(sCarpeta).FullName.Replace("/", "\")
    End Function

    Private Shared Function Entradas(aZip As String) As String()
        Using oZip As ZipArchive = ZipFile.OpenRead(aZip)
            ' Entry names are sorted so the comparisons do not depend on the order inside the
            ' archive.
            Return oZip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n).ToArray()
        End Using
    End Function

    <Fact>
    Sub ComprimirFichero_deja_el_zip_al_lado()
        Dim sCarpeta As String = Carpeta("zip1"), sZip As String = "", sError As String = ""
        File.WriteAllText(sCarpeta & "\factura.xml", "<Factura/>")
        Assert.True(SharedUtils.ComprimirFichero(sCarpeta & "\factura.xml", sZip, sError), sError)
        ' The zip takes the file's name with .zip and sits beside it.
        Assert.Equal(sCarpeta & "\factura.zip", sZip)
        Assert.Equal({"factura.xml"}, Entradas(sZip))
        ' Only the source and the zip remain, so no temporary files are left in the folder.
        Assert.Equal({"factura.xml", "factura.zip"}, Directory.GetFileSystemEntries(sCarpeta).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))

        Assert.False(SharedUtils.ComprimirFichero(sCarpeta & "\otra.xml", sZip, sError))
        ' A missing source returns False, and sError starts with "Error." followed directly by the
        ' exception text.
        Assert.StartsWith("Error.La ruta", sError)
    End Sub

    <Fact>
    Sub ComprimirFicheros_junta_los_del_documento_y_uno_mas()
        Dim sCarpeta As String = Carpeta("zip2"), sZip As String = "", sError As String = ""
        Dim oFicheros As New DataTable
        oFicheros.Columns.Add("RutaFisica")
        For Each sNombre As String In {"a.pdf", "b.pdf", "factura.xml"}
            File.WriteAllText(sCarpeta & "\" & sNombre, sNombre)
            If sNombre <> "factura.xml" Then oFicheros.Rows.Add(sCarpeta & "\" & sNombre)
        Next
        ' This row points at a file that does not exist. The call still succeeds and leaves it out
        ' of the zip.
        oFicheros.Rows.Add(sCarpeta & "\no-existe.pdf")

        Assert.True(SharedUtils.ComprimirFicheros(oFicheros, 42, sCarpeta & "\factura.xml", sZip, sError), sError)
        ' The zip is named after the number given, in the extra file's folder, and holds the
        ' table's existing files plus that extra file.
        Assert.Equal(sCarpeta & "\42.zip", sZip)
        Assert.Equal({"a.pdf", "b.pdf", "factura.xml"}, Entradas(sZip))
    End Sub

    <Fact>
    Sub DatosFacturaAPI_lee_las_claves_de_la_API()
        ' Several JSON keys map to properties with other names, for example Date to FechaFactura,
        ' Client to Cliente, Currency to Moneda, to_net_id to NumeroRegistro and state_updated_at
        ' to FechaActualizacionEstado.
        Dim oDatos = JsonConvert.DeserializeObject(Of DatosFacturaAPI)(
            "{""Invoices"": [{""Id"": 7, ""Number"": ""F-7"", ""Date"": ""2026-03-01T00:00:00"", ""Client"": {""Id"": 3, ""Name"": ""Cliente"", ""TaxCode"": ""B123""}, " &
            """Project"": {""Id"": 4, ""Name"": ""Obra""}, ""State"": ""sent"", ""Total"": 121.5, ""Currency"": ""EUR"", " &
            """Updated_At"": ""2026-03-02T10:00:00"", ""to_net_id"": ""R-1"", ""state_updated_at"": ""2026-03-03T00:00:00""}]}")
        Dim oFactura As DatosInvoiceAPI = oDatos.Invoices.Single()
        ' Every field is compared as text, and Total uses the invariant culture so that the
        ' decimal point does not depend on the machine.
        Assert.Equal({"7", "F-7", "2026-03-01", "3 Cliente B123", "4 Obra", "sent", "121.5", "EUR", "2026-03-02 10:00", "R-1", "2026-03-03"},
                     {CStr(oFactura.Id), oFactura.Number, oFactura.FechaFactura.ToString("yyyy-MM-dd"), oFactura.Cliente.Id & " " & oFactura.Cliente.Name & " " & oFactura.Cliente.TaxCode,
                      oFactura.Proyecto.Id & " " & oFactura.Proyecto.Name, oFactura.State, oFactura.Total.ToString(Globalization.CultureInfo.InvariantCulture), oFactura.Moneda,
                      oFactura.FechaInsertUpdate.ToString("yyyy-MM-dd HH:mm"), oFactura.NumeroRegistro, oFactura.FechaActualizacionEstado.ToString("yyyy-MM-dd")})
    End Sub

    <Fact>
    Sub General_lee_y_guarda_los_nodos_del_config()
        Assert.True(General.GuardaValorNodo("ServiceName", "OtroServicio"))
        Assert.Equal("OtroServicio", General.DameValorNodo("ServiceName"))
        ' Started from another folder, it saves the file that it reads.
        Dim sCarpeta As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Path.GetTempPath()
        Try
            General.GuardaValorNodo("ServiceName", "Desde otra carpeta")
        Finally
            Environment.CurrentDirectory = sCarpeta
        End Try
        Assert.Equal("Desde otra carpeta", General.DameValorNodo("ServiceName"))
        ' Saving a node that does not exist adds nothing, and reading it gives "".
        General.GuardaValorNodo("NoExiste", "x")
        Assert.Equal("", General.DameValorNodo("NoExiste"))
        ' Other sections of the config, such as the smtp element, come through the saves
        ' unchanged.
        Assert.Equal("efactura@localhost", Xml.Linq.XDocument.Load("Ahora_Impresion.exe.config").Descendants("smtp").Single().Attribute("from").Value)
    End Sub
End Class
