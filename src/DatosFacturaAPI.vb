' Newtonsoft.Json mapping types for an invoice list read from an API. DatosFacturaAPI holds the
' invoices, and each invoice nests one client and one project object. JsonProperty attributes tie
' the Spanish-named properties to the API's English or snake_case keys.
Imports Newtonsoft.Json

Public Class DatosFacturaAPI
    ''' <summary>
    ''' No JsonProperty here, so Json.NET binds this list to the key named after the property,
    ''' Invoices.
    ''' </summary>
    Public Property Invoices() As List(Of DatosInvoiceAPI)

End Class


Public Class DatosInvoiceAPI
    <JsonProperty(PropertyName:="Id")>
    Public Property Id As Integer
    <JsonProperty(PropertyName:="Number")>
    Public Property Number As String
    ''' <summary>
    ''' The JSON key Date fills FechaFactura, so renaming the property does not change the wire
    ''' format.
    ''' </summary>
    <JsonProperty(PropertyName:="Date")>
    Public Property FechaFactura As Date
    <JsonProperty(PropertyName:="Client")>
    Public Property Cliente As DatosClientAPI
    <JsonProperty(PropertyName:="Project")>
    Public Property Proyecto As DatosProyectAPI
    <JsonProperty(PropertyName:="State")>
    Public Property State As String
    <JsonProperty(PropertyName:="Total")>
    Public Property Total As Double
    <JsonProperty(PropertyName:="Currency")>
    Public Property Moneda As String
    <JsonProperty(PropertyName:="Updated_At")>
    Public Property FechaInsertUpdate As Date
    ''' <summary>
    ''' The to_net_id value is kept as text, not as a number.
    ''' </summary>
    <JsonProperty(PropertyName:="to_net_id")>
    Public Property NumeroRegistro As String
    <JsonProperty(PropertyName:="state_updated_at")>
    Public Property FechaActualizacionEstado As Date

End Class

Public Class DatosProyectAPI
    <JsonProperty(PropertyName:="Id")>
    Public Property Id As Integer
    <JsonProperty(PropertyName:="Name")>
    Public Property Name As String

End Class

Public Class DatosClientAPI
    <JsonProperty(PropertyName:="Id")>
    Public Property Id As Integer
    <JsonProperty(PropertyName:="Name")>
    Public Property Name As String
    <JsonProperty(PropertyName:="TaxCode")>
    Public Property TaxCode As String


End Class
