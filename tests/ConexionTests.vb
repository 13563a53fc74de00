Imports System.Data.SqlClient

''' <summary>AhoraConexion against the SQL Server stand-in.</summary>
Public Class ConexionTests
    Inherits Entorno

    ''' <summary>
    ''' Uses the configured server, database and user with the wrong password "otra", so Conectar
    ''' must return False, put the server's access-denied text in sErr and leave the state Closed.
    ''' </summary>
    <Fact>
    Sub Conecta_desconecta_y_rechaza_un_acceso_erroneo()
        Dim sErr As String = ""
        Dim oCn As New AhoraConexion(General.DameValorNodo("Server"), General.DameValorNodo("BBDD"), General.DameValorNodo("User"), "otra")
        Assert.False(oCn.Conectar(sErr))
        Assert.StartsWith("Access denied for user 'efactura'", sErr)
        Assert.Equal(ConnectionState.Closed, oCn.Estado())

        ' Conecta already asserts that Conectar succeeded, so these lines check only the state
        ' that Estado reports and that Desconectar returns True and closes the connection.
        oCn = Conecta()
        Assert.Equal(ConnectionState.Open, oCn.Estado())
        Assert.True(oCn.Desconectar(sErr))
        Assert.Equal(ConnectionState.Closed, oCn.Estado())

        ' An empty server name is refused with the program's own Spanish message, not with a text
        ' from the server.
        Assert.False(New AhoraConexion("", "ERP", "efactura", "").Conectar(sErr))
        Assert.Equal("No se especifico ningun servidor", sErr)
    End Sub

    <Fact>
    Sub Un_procedimiento_da_su_valor_sus_errores_y_sus_avisos()
        Dim oCn As AhoraConexion = Conecta(), sErr As String = ""
        ' The only slot is left Nothing, and after the call it holds the procedure's result, which
        ' is 2 with the rows that Entorno inserts.
        Dim lParam(0) As SqlParameter
        Assert.True(oCn.EjecutaStoredProcedure("pObjetos_Envios_Electronicos_Comprobar", lParam, sErr))
        Assert.Equal(2, lParam(0).Value)

        ' Slot 0 again stays Nothing to receive the result, and the named input parameters start
        ' at index 1.
        Dim lFirma(2) As SqlParameter
        lFirma(1) = New SqlParameter("@IdEmpresa", SqlDbType.Int) With {.Value = 1}
        lFirma(2) = New SqlParameter("@Firma", SqlDbType.VarChar, 250) With {.Value = "Firma Ñ"}
        Assert.True(oCn.EjecutaStoredProcedure("pEmpresa_Firma_Configurar", lFirma, sErr))
        ' Reading the column back shows that the "Ñ" in the VarChar parameter is stored unchanged.
        Assert.Equal("Firma Ñ", oCn.DameValorCampo("SELECT Certificado FROM Empresa WHERE IdEmpresa = 1"))

        ' A warning is reported by its own call alone.
        oCn.ExecuteSql("CREATE OR REPLACE PROCEDURE pAviso() SIGNAL SQLSTATE '01000' SET MESSAGE_TEXT = 'Aviso de prueba'")
        Assert.False(oCn.EjecutaStoredProcedure("pAviso", lParam, sErr))
        ' The overload without a parameter array succeeds here, so the warning from the call
        ' before it is not carried into this call.
        Assert.True(oCn.EjecutaStoredProcedure("pObjetos_Envios_Electronicos_Comprobar", sErr))
        sErr = ""

        Valor("UPDATE eFactura_Objetos_Configuracion SET Habilitado = 0")
        Assert.False(oCn.EjecutaStoredProcedure("pObjetos_Envios_Electronicos_Comprobar", lParam, sErr))
        Assert.Equal("Error al Ejecutar el procedimiento pObjetos_Envios_Electronicos_Comprobar" & vbNewLine, sErr)

        sErr = ""
        Assert.False(oCn.EjecutaStoredProcedure("pNoExiste", lParam, sErr))
        Assert.EndsWith("Could not find stored procedure 'pNoExiste'.", sErr)

        ' Without a parameter array the warning comes back as the procedure name, " : " and the
        ' message text.
        Assert.False(oCn.EjecutaStoredProcedure("pAviso", sErr))
        Assert.Equal("pAviso : Aviso de prueba", sErr)
        sErr = ""
        Assert.True(oCn.EjecutaStoredProcedure("pObjetos_Envios_Electronicos_Comprobar", sErr) = False)
        Assert.Equal("Error al Ejecutar el procedimiento pObjetos_Envios_Electronicos_Comprobar", sErr)
    End Sub

    ''' <summary>
    ''' OpenDataTable keeps the column types, and returns Nothing on failure with the error in sErr.
    ''' DameValorCampo returns "" for a NULL column and Nothing when there is no row.
    ''' </summary>
    <Fact>
    Sub Tablas_valores_y_filas_afectadas()
        Dim oCn As AhoraConexion = Conecta(), sErr As String = ""
        ' The literal row with -1 comes first, and Id still arrives as Integer.
        Dim oTabla As DataTable = oCn.OpenDataTable("SELECT -1 Id,'Todas las empresas' Descrip UNION Select IdEmpresa,Nombre FROM Empresa", sErr)
        Assert.Equal(GetType(Integer), oTabla.Columns("Id").DataType)
        Assert.Equal({"Todas las empresas", "Empresa Uno", "Empresa Dos"}, oTabla.Rows.Cast(Of DataRow)().Select(Function(r) r("Descrip")))
        Assert.Null(oCn.OpenDataTable("SELECT * FROM NoExiste", sErr))
        Assert.Contains("NoExiste", sErr)

        ' The second argument picks the column by name, and without it the first column is read.
        Assert.Equal("Empresa Dos", oCn.DameValorCampo("SELECT IdEmpresa, Nombre FROM Empresa WHERE IdEmpresa = 2", "Nombre"))
        Assert.Equal("", oCn.DameValorCampo("SELECT Certificado FROM Empresa WHERE IdEmpresa = 1"))
        Assert.Null(oCn.DameValorCampo("SELECT Nombre FROM Empresa WHERE IdEmpresa = 9"))

        Assert.True(oCn.ExecuteSql("UPDATE Empresa SET Nombre = 'Uno' WHERE IdEmpresa = 1"))
        ' No row has IdEmpresa 9, so no row is affected and ExecuteSql returns False even though
        ' the statement is valid.
        Assert.False(oCn.ExecuteSql("UPDATE Empresa SET Nombre = 'Nueve' WHERE IdEmpresa = 9"))
    End Sub

    ''' <summary>
    ''' A row for the saved IdDelegacion wins over the row with -1. The -1 row is used when no row
    ''' matches the delegation, and a parameter with no rows at all gives "".
    ''' </summary>
    <Fact>
    Sub DameValorParametro_prefiere_el_de_la_delegacion()
        Valor("INSERT INTO Lornevan_Configuracion VALUES (@p0, 2, @p1), (@p0, -1, @p2)", "PRUEBA", "DELEGACION", "TODAS")
        General.GuardaValorNodo("IdDelegacion", "2")
        Assert.Equal("DELEGACION", Conecta().DameValorParametro("PRUEBA"))
        General.GuardaValorNodo("IdDelegacion", "3")
        Assert.Equal("TODAS", Conecta().DameValorParametro("PRUEBA"))
        Assert.Equal("", Conecta().DameValorParametro("NO_EXISTE"))
    End Sub
End Class
