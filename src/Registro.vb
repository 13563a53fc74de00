''' <summary>
''' Holds one record as public mutable fields with no behaviour: three integer IDs, two file-name
''' strings, object and description text, and three email strings.
''' </summary>
Public Class Registro
    Public IdDoc As Integer
    Public IdDocObjeto As Integer
    Public IdDocumento As Integer
    Public FicheroDocumento As String
    Public FicheroEmail As String
    Public Objeto As String
    Public Descrip As String
    Public EMail As String
    Public EMail_CC As String
    Public EMail_CCO As String

End Class
