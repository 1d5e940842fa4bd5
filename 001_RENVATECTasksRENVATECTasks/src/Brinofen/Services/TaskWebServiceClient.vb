Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' The client of a web-service task: gets an OAuth 2.0 token at url (password grant: userName
    ''' and password, client id accessToken and client secret secretKey), then asks childUrl for
    ''' the zone's and region's data of forecastingNumOfDays days from today plus
    ''' forecastingOffsetDays, and saves the answer as targetFolder\fileName. It has one
    ''' implementation; the implementation name is not read.
    ''' </summary>
    Public Class TaskWebServiceClient
        Public Function GetAndSaveResponse(ByVal url As String, ByVal childUrl As String, ByVal accessToken As String, ByVal secretKey As String, ByVal region As String,
                                           ByVal userName As String, ByVal password As String, ByVal webServiceImplementation As String, ByVal zoneId As Integer,
                                           ByVal targetFolder As String, ByVal fileName As String, ByVal forecastingNumOfDays As Integer, ByVal forecastingOffsetDays As Integer) As String
            Using client As New WebClient()
                Dim form As New NameValueCollection From {{"grant_type", "password"}, {"username", userName}, {"password", password}, {"client_id", accessToken}, {"client_secret", secretKey}}
                Dim token = JObject.Parse(Encoding.UTF8.GetString(client.UploadValues(url, form))).Value(Of String)("access_token")
                client.Headers(HttpRequestHeader.Authorization) = "Bearer " & token
                Dim firstDay = Date.Today.AddDays(forecastingOffsetDays)
                Dim query = String.Format(Globalization.CultureInfo.InvariantCulture, "?zoneId={0}&region={1}&from={2:yyyy-MM-dd}&to={3:yyyy-MM-dd}",
                                          zoneId, Uri.EscapeDataString(If(region, "")), firstDay, firstDay.AddDays(forecastingNumOfDays - 1))
                Directory.CreateDirectory(targetFolder)
                Dim target = Path.Combine(targetFolder, fileName)
                client.DownloadFile(childUrl & query, target)
                Return target
            End Using
        End Function
    End Class
End Namespace
