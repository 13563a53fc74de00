' A modal form for linking a certificate from the Windows personal store to one company, or for
' unlinking it. Carga stores the connection and company id, shows the company name, fills the grid
' through CargaCertificados and then blocks in ShowDialog. The two button handlers both call the
' pEmpresa_Firma_Configurar stored procedure. Assigning passes the selected row's name, and
' unlinking passes empty text. The handlers rely on the fields that Carga sets, so Carga must run
' before the form is shown.
Imports SBWinCertStorage
Imports SBPDF
Imports SBPDFSecurity
Imports SBX509
Imports SBUtils
Imports SBRDN
Imports SBConstants
Imports SBMessages

Public Class Seleccion_Firma
    ''' <summary>
    ''' A new store object is built on each CargaCertificados call, and the grid is filled from it.
    ''' </summary>
    Private SystemStore As TElWinCertStorage
    Private pIdEmpresa As Integer
    Private pAhora_Conexion As AhoraConexion

    ' Carga de los certificados del sistema
    Public Sub Carga(ByRef Ahora_Conexion As AhoraConexion, ByVal aIdEmpresa As Integer)
        Dim Firma As String = ""

        pAhora_Conexion = Ahora_Conexion

        If (IsBlank(aIdEmpresa)) Then
            MsgBox("Debe de seleccionar una empresa")
            Exit Sub
        End If

        pIdEmpresa = aIdEmpresa
        ' Both lookups build their SQL by appending the numeric company id.
        txtEmpresa.Text = pAhora_Conexion.DameValorCampo("SELECT Nombre FROM Empresa WHERE IdEmpresa=" & pIdEmpresa, "").ToString()
        ' ISNULL turns a company with no linked certificate into empty text rather than a database
        ' null.
        Firma = pAhora_Conexion.DameValorCampo("SELECT ISNULL(Certificado,'') FROM vEmpresa_Certificados WHERE IdEmpresa = " & pIdEmpresa, "").ToString()

        ' Carga de los certificados del sistema
        CargaCertificados(Firma)
        ' Blocks until one of its buttons closes the form.
        Me.ShowDialog()

    End Sub
    ' Carga de los certificados del sistema
    Public Sub CargaCertificados(ByVal aCertificado As String)
        Dim i As Integer

        SBUtils.SetLicenseKey("YOUR-SECUREBLACKBOX-LICENSE-KEY")

        'TurboPDF require initialization prior to its usage
        SBPDF.Initialize()

        'TurboPDFSecurity require initialization prior to its usage
        SBPDFSecurity.Initialize()

        ' Carga de los certificados del sistema
        SystemStore = New TElWinCertStorage
        ' BeginUpdate and EndUpdate wrap the store-list change, so "MY", the Windows personal
        ' store, is applied as one update.
        SystemStore.SystemStores.BeginUpdate()
        Try
            SystemStore.SystemStores.Clear()
            SystemStore.SystemStores.Add("MY")
        Finally
            SystemStore.SystemStores.EndUpdate()
            ' Rows are added only after EndUpdate, when the store's certificates are available.
            ' With an empty store, Count - 1 is -1 and no rows are added.
            For i = 0 To SystemStore.Count - 1
                grdFirmas.Rows.Add(SystemStore.Certificates(i).ValidTo, SystemStore.Certificates(i).SubjectName.CommonName)
            Next

        End Try
    End Sub

    Public Sub New()
        ' Required by the Windows Form Designer
        InitializeComponent()

    End Sub

    Private Sub cmdCerrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCerrar.Click
        Me.Close()
    End Sub

    Private Sub CmdAsignar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdAsignar.Click
        Dim Firma As String = ""
        Dim prmParamet(2) As SqlClient.SqlParameter
        Dim strError As String = ""
        Dim strMensaje As String = ""

        ' With no current row, Firma stays empty and the blank check below stops the handler.
        If grdFirmas.CurrentRow IsNot Nothing Then Firma = grdFirmas.CurrentRow.Cells.Item("Firma").Value.ToString()

        If (IsBlank(Firma)) Then
            MsgBox("Debes de seleccionar una firma", MsgBoxStyle.Information, "Selección")
            Exit Sub
        End If

        ' An expired certificate only adds a warning to the confirmation text; the user can still
        ' link it.
        If (CDate(grdFirmas.CurrentRow.Cells.Item("Caducidad").Value) < Now()) Then
            strMensaje = "¡Atención!" & vbNewLine &
                        "Este certificado está caducado. " & vbCrLf & vbCrLf
        End If
        strMensaje += "¿Deseas vincular la firma """ & Firma & """ a la empresa """ & txtEmpresa.Text & """?"

        ' Answering No leaves the database unchanged and the form open.
        If (MsgBox(strMensaje, MsgBoxStyle.YesNo, "Firma") = MsgBoxResult.No) Then
            Exit Sub
        End If

        prmParamet(1) = New SqlClient.SqlParameter("@IdEmpresa", SqlDbType.Int)
        prmParamet(2) = New SqlClient.SqlParameter("@Firma", SqlDbType.VarChar, 250)

        prmParamet(1).Value = pIdEmpresa
        prmParamet(2).Value = Firma

        ' On failure the form stays open so the user can retry or close it.
        If (Not pAhora_Conexion.EjecutaStoredProcedure("pEmpresa_Firma_Configurar", prmParamet, strError)) Then
            MsgBox("Error guardando firma", MsgBoxStyle.Critical, "Error ...")
            Exit Sub
        End If

        ' Closing ends the ShowDialog call in Carga.
        Me.Close()

    End Sub

    Public Function IsBlank(ByVal aValue As Object) As Boolean
        ' OrElse short-circuits, so ToString runs only once the value is known to be neither
        ' DBNull nor Nothing. For example, DBNull.Value gives True, "" gives True, and " " gives
        ' False.
        IsBlank = (IsDBNull(aValue) OrElse IsNothing(aValue) OrElse aValue.ToString = "")
    End Function

    Private Sub btnBorrar_Click(sender As Object, e As EventArgs) Handles btnBorrar.Click
        Dim Firma As String = ""
        Dim prmParamet(2) As SqlClient.SqlParameter
        Dim strError As String = ""
        Dim strMensaje As String = ""

        ' This query has no ISNULL, so a null certificate reaches IsBlank as DBNull, and IsBlank
        ' treats it as blank.
        Firma = pAhora_Conexion.DameValorCampo("SELECT Certificado FROM vEmpresa_Certificados WHERE IdEmpresa = " & pIdEmpresa, "").ToString()

        If (IsBlank(Firma)) Then
            MsgBox("No existe firma vinculada a esta empresa", MsgBoxStyle.Information, "Selección")
            Exit Sub
        End If

        strMensaje = "¿Deseas desvincular la firma " & Firma & vbNewLine
        strMensaje += "de la empresa " & txtEmpresa.Text & "?"

        If (MsgBox(strMensaje, MsgBoxStyle.YesNo, "Firma") = MsgBoxResult.No) Then
            Exit Sub
        End If

        prmParamet(1) = New SqlClient.SqlParameter("@IdEmpresa", SqlDbType.Int)
        prmParamet(2) = New SqlClient.SqlParameter("@Firma", SqlDbType.VarChar, 250)

        prmParamet(1).Value = pIdEmpresa
        ' Unlinking reuses the assign procedure, sending empty text as @Firma for the same
        ' company.
        prmParamet(2).Value = ""

        If (Not pAhora_Conexion.EjecutaStoredProcedure("pEmpresa_Firma_Configurar", prmParamet, strError)) Then
            MsgBox("Error guardando firma", MsgBoxStyle.Critical, "Error ...")
            Exit Sub
        End If

        Me.Close()
    End Sub
End Class
