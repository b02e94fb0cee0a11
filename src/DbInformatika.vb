Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports Newtonsoft.Json.Linq

''' <summary>
''' Ova klasa sadrži sve metode za komunikaciju sa eRačun servisima
''' </summary>
Public Class DbInformatika

#Region "Inicijalizacija"
    Sub New()
        ' Postavljamo security protokol na TLS 1.2
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

#End Region

#Region "Private varijable"
    ' Inicjalizacija loggera
    Protected _logger As New Logger
    ' Token mora biti dobiven sa login metodom i šalje se u svakom zahtjevu
    Protected _accessToken As String
    ' URL servisa (produkcijski ili test)
    Protected _serviceUrl As String
    ' Timeout u milisekundama za zahtjev prema serveru od 100 sekundi
    Protected _requestTimeout As Integer = 100000
    ' Serverski odgovor kao ReadToEnd
    Protected _serviceResponseRaw As String
    ' Eventualna greška 
    Protected _errorMessage As String

#End Region

#Region "Properties"
    ''' <summary>
    ''' Valjani access token
    ''' </summary>
    ''' <value>let</value>
    ''' <remarks>Access token dobiva se metodom Token prilikom logiranja na servis</remarks>
    Public Property AccessToken() As String
        Get
            Return _accessToken
        End Get
        Set(ByVal value As String)
            _accessToken = value
        End Set
    End Property

    ''' <summary>
    ''' URL servisa, ovisno o tome da li koristi produkcisjki ili test servis
    ''' </summary>
    ''' <value>let</value>
    Public Property ServiceUrl() As String
        Get
            Return _serviceUrl
        End Get
        Set(ByVal value As String)
            _serviceUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Timeout zahtjeva prema serveru u milisekundama
    ''' </summary>
    ''' <value>let</value>
    ''' <remarks>Timeout na strani klijenta</remarks>
    Public Property RequestTimeout() As Integer
        Get
            Return _requestTimeout
        End Get
        Set(ByVal value As Integer)
            _requestTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Odgovor servera sa sadržajem
    ''' </summary>
    ''' <value>read-only</value>
    ''' <remarks>
    ''' Sirovi sadržaj zadnjeg odgovora servera (JSON), uključujući i odgovore s greškom.
    ''' </remarks>
    Public ReadOnly Property ServiceResponseRaw() As String
        Get
            Return _serviceResponseRaw
        End Get
    End Property

    ''' <summary>
    ''' Lokacija foldera u koime se smijeju kreirati log datoteke
    ''' </summary>
    ''' <value>let</value>
    ''' <remarks>Folder mora postojati</remarks>
    Public Property LogDirPath() As String
        Get
            Return _logger.LogDirPath
        End Get
        Set(ByVal value As String)
            _logger.LogDirPath = value
        End Set
    End Property

    ''' <summary>
    ''' Servisna poruka o grešci operacije
    ''' </summary>
    ''' <value>read-only</value>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property
#End Region

#Region "Pomoćne metode"
    ''' <summary>
    ''' Počisti sve varijable
    ''' </summary>
    Private Sub CleanState()
        _serviceResponseRaw = ""
        _errorMessage = ""
        ' postavljanjem praznog stringa kao sadržaj, upisati će timestamp za novi zahtjev
        _logger.LogRequestMessage("", "")
        ' postavljanjem praznog stringa kao sadržaj, upisati će timestamp za novi odgovor
        _logger.LogResponseMessage("", "")
    End Sub

    Private Function CheckMandatoryParams()
        If String.IsNullOrEmpty(_serviceUrl) Then
            _errorMessage = "GREŠKA: Neispravan URL!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        If String.IsNullOrEmpty(_accessToken) Then
            _errorMessage = "GREŠKA: Neispravan token!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        Return True
    End Function

#End Region

#Region "Komunikacija sa serverom"
    ''' <summary>
    ''' Prijava korisnika i dohvat tokena za autorizaciju servisa
    ''' </summary>
    ''' <param name="username">(string, obavezan) Korisničko ime dobiveno sa eRačun portala</param>
    ''' <param name="password">(string, obavezan) Lozinka za servise dobivena sa eRačun portala</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function Token(ByVal username As String, ByVal password As String) As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = _serviceUrl + "Token"

        _logger.AppendLogMessage("*** Token")

        ' očisti sve varijable
        CleanState()

        ' Ako ne postoji url, izlaz igreška
        If String.IsNullOrEmpty(_serviceUrl) Then
            _errorMessage = "GREŠKA: Neispravan URL!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Ako ne postoji username, izlaz i greška
        If String.IsNullOrEmpty(username) Then
            _errorMessage = "GREŠKA: Neispravno korisničko ime!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Ako ne postoji password, izlaz i greška
        If String.IsNullOrEmpty(password) Then
            _errorMessage = "GREŠKA: Neispravna lozinka!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type header
        restRequest.ContentType = "application/x-www-form-urlencoded"

        restRequest.Accept = "application/json"
        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' Formiraj listu parametara koje šalješ u requestu
            Dim postParams As New List(Of String)
            postParams.Add("grant_type=password")
            postParams.Add(String.Format("username={0}", Uri.EscapeDataString(username)))
            postParams.Add(String.Format("password={0}", Uri.EscapeDataString(password)))

            ' Formiraj jednu vrijednost od liste parametara odvojenih znakom &
            Dim postString As String = String.Join("&", postParams)

            ' Logiraj string koji će biti poslan serveru, bez lozinke
            _logger.LogRequestMessage(localServiceUrl, String.Join("&", postParams.Take(2)) & "&password=*****")

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Provjeri postoji li u odgovoru token
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            If jsonParsed.ContainsKey("access_token") Then
                _accessToken = jsonParsed.GetValue("access_token").ToString()
                Return True
            End If

            _errorMessage = "GREŠKA: Server nije vratio token!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("error") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("error").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("error").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Šalje e-račun u UBL formatu serveru za obradu
    ''' </summary>
    ''' <param name="companyGuid">(string(36), obavezan) Oib/GUID tvrtke koja vrši slanje</param>
    ''' <param name="eRacunXml">(string, obavezan) E-račun koji se šalje serveru</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function SendSendingInvoiceUbl(ByVal companyGuid As String, ByVal eRacunXml As String) As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/SendingInvoice/SendSendingInvoiceUbl")

        _logger.AppendLogMessage("*** SendSendingInvoiceUbl")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je companyGuid unesen
        If String.IsNullOrEmpty(companyGuid) Then
            _errorMessage = "GREŠKA: Neispravan companyGuid!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' provjeri da li je eRacun unesen
        If String.IsNullOrEmpty(eRacunXml) Then
            _errorMessage = "GREŠKA: Neispravan XML računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' osnovni račun konvertiraj u bytes od UTF8
            Dim byteInvoice As Byte() = Encoding.UTF8.GetBytes(eRacunXml)
            Dim b64Invoice As String = Convert.ToBase64String(byteInvoice)

            ' kreiraj json objekt i dodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("companyGuid", companyGuid))
            requestBody.Add(New JProperty("base64EncodedUbl", b64Invoice))
            requestBody.Add(New JProperty("ublDocumentType", 1))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Provjeri postoji li u odgovoru GUID računa
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            If jsonParsed.ContainsKey("guid") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("guid").ToString()) Then
                Return True
            End If

            ' GUID računa nije prisutan, pokušaj pronaći grešku
            _errorMessage = "GREŠKA: Server nije vratio GUID računa. Slanje e-računa nije uspjelo!"

            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dohvaća listu poslanih računa iz sustava
    ''' </summary>
    ''' <param name="companyGuid">(string(36), obavezan) Oib/GUID tvrtke za koju se dohvaća slanje</param>
    ''' <param name="dateFrom">(string, opcionalno) Početni datum u formatu dd.MM.yyyy za koji se dohvaća slanje - uključuje i navedeni datum</param>
    ''' <param name="dateTo">(string, opcionalno) Krajni datum u formatu dd.MM.yyyy za koji se dohvaća slanje - uključuje i navedeni datum</param>
    ''' <param name="uniqueIdFrom">(string, opcionalno) Jedinstveni broj - od računa</param>
    ''' <param name="uniqueIdTo">(string, opcionalno) Jedinstveni broj - do računa</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function GetSendingInvoiceList(ByVal companyGuid As String, Optional ByVal dateFrom As String = "", Optional ByVal dateTo As String = "", Optional ByVal uniqueIdFrom As String = "", Optional ByVal uniqueIdTo As String = "") As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/SendingInvoice/GetSendingInvoiceList")

        _logger.AppendLogMessage("*** GetSendingInvoiceList")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je companyGuid unesen
        If String.IsNullOrEmpty(companyGuid) Then
            _errorMessage = "GREŠKA: Neispravan companyGuid!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("companyGuid", companyGuid))

            ' provjeri da li je datum unesen
            If Not String.IsNullOrEmpty(dateFrom) Then
                Dim temporaryDateFrom As DateTime = DateTime.ParseExact(dateFrom, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
                Dim formattedDateFrom = temporaryDateFrom.ToString("yyyy-MM-dd")

                requestBody.Add(New JProperty("dateFrom", formattedDateFrom))
            End If

            ' provjeri da li je datum unesen
            If Not String.IsNullOrEmpty(dateTo) Then
                Dim temporaryDateTo As DateTime = DateTime.ParseExact(dateTo, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
                Dim formattedDateTo = temporaryDateTo.ToString("yyyy-MM-dd")

                requestBody.Add(New JProperty("dateTo", formattedDateTo))
            End If

            If Not String.IsNullOrEmpty(uniqueIdFrom) Then
                requestBody.Add(New JProperty("uniqueIdFrom", uniqueIdFrom))
            End If

            If Not String.IsNullOrEmpty(uniqueIdTo) Then
                requestBody.Add(New JProperty("uniqueIdTo", uniqueIdTo))
            End If

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li sendingInvoices json i da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("sendingInvoices") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <sendingInvoices> i/ili <errorMessage>
            _errorMessage = "GREŠKA: Server nije vratio listu izlaznih računa!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dohvaća poslani račun u UBL formatu 
    ''' </summary>
    ''' <param name="invoiceGuid">(string(36), obavezan) id računa koji se dohvaća</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function GetSendingInvoice(ByVal invoiceGuid As String) As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/SendingInvoice/GetSendingInvoice")

        _logger.AppendLogMessage("*** GetSendingInvoice")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je invoiceGuid unesen
        If String.IsNullOrEmpty(invoiceGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("guid", invoiceGuid))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li sendingInvoiceUBL json i da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("sendingInvoiceUBL") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <sendingInvoiceUBL> i/ili <errorMessage>
            _errorMessage = "GREŠKA: Server nije vratio izlazni račun!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dohvaća status poslanog računa
    ''' </summary>
    ''' <param name="invoiceGuid">(string(36), obavezan) id računa</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function GetSendingInvoiceStatus(ByVal invoiceGuid As String) As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/SendingInvoice/GetSendingInvoiceStatus")

        _logger.AppendLogMessage("*** GetSendingInvoiceStatus")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je invoiceGuid unesen
        If String.IsNullOrEmpty(invoiceGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("guid", invoiceGuid))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li sendingInvoiceStatus json i da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("sendingInvoiceStatus") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <sendingInvoiceStatus> i/ili <errorMessage>
            _errorMessage = "GREŠKA: Server nije vratio status izlaznog računa!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dohvaća PDF vizualizaciju računa
    ''' </summary>
    ''' <param name="invoiceGuid">(string(36), obavezan) id računa</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function GetSendingInvoiceDetailVisualization(ByVal invoiceGuid As String) As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/SendingInvoice/GetSendingInvoiceDetailVisualization")

        _logger.AppendLogMessage("*** GetSendingInvoiceDetailVisualization")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je invoiceGuid unesen
        If String.IsNullOrEmpty(invoiceGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("guid", invoiceGuid))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li sendingInvoiceDetailVisualization json i da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("sendingInvoiceDetailVisualization") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <sendingInvoiceDetailVisualization> i/ili <errorMessage>
            _errorMessage = "GREŠKA: Server nije vratio PDF izlaznog račun!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dohvaća listu ulaznih računa
    ''' </summary>
    ''' <param name="companyGuid">(string(36), obavezan) Oib/GUID tvrtke za koju se dohvaća</param>
    ''' <param name="dateFrom">(string, opcionalno) Početni datum u formatu dd.MM.yyyy za koji se dohvaća - uključuje i navedeni datum</param>
    ''' <param name="dateTo">(string, opcionalno) Krajni datum u formatu dd.MM.yyyy za koji se dohvaća - uključuje i navedeni datum</param>
    ''' <param name="uniqueIdFrom">(string, opcionalno) Jedinstveni broj - od računa</param>
    ''' <param name="uniqueIdTo">(string, opcionalno) Jedinstveni broj - do računa</param>
    ''' <param name="invoiceStatus">(string, opcionalno) Status računa</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function GetInvoiceList(ByVal companyGuid As String, Optional ByVal dateFrom As String = "", Optional ByVal dateTo As String = "", Optional ByVal uniqueIdFrom As String = "", Optional ByVal uniqueIdTo As String = "", Optional ByVal invoiceStatus As String = "") As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/Invoice/GetInvoiceList")

        _logger.AppendLogMessage("*** GetInvoiceList")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je companyGuid unesen
        If String.IsNullOrEmpty(companyGuid) Then
            _errorMessage = "GREŠKA: Neispravan companyGuid!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("companyGuid", companyGuid))

            ' provjeri da li je datum unesen
            If Not String.IsNullOrEmpty(dateFrom) Then
                Dim temporaryDateFrom As DateTime = DateTime.ParseExact(dateFrom, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
                Dim formattedDateFrom = temporaryDateFrom.ToString("yyyy-MM-dd")

                requestBody.Add(New JProperty("dateFrom", formattedDateFrom))
            End If

            ' provjeri da li je datum unesen
            If Not String.IsNullOrEmpty(dateTo) Then
                Dim temporaryDateTo As DateTime = DateTime.ParseExact(dateTo, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
                Dim formattedDateTo = temporaryDateTo.ToString("yyyy-MM-dd")

                requestBody.Add(New JProperty("dateTo", formattedDateTo))
            End If

            If Not String.IsNullOrEmpty(uniqueIdFrom) Then
                requestBody.Add(New JProperty("uniqueIdFrom", uniqueIdFrom))
            End If

            If Not String.IsNullOrEmpty(uniqueIdTo) Then
                requestBody.Add(New JProperty("uniqueIdTo", uniqueIdTo))
            End If

            If Not String.IsNullOrEmpty(invoiceStatus) Then
                requestBody.Add(New JProperty("invoiceStatus", invoiceStatus))
            End If

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li invoices json i da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("invoices") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <invoices> i/ili <errorMessage>
            _errorMessage = "GREŠKA: Server nije vratio listu ulaznih računa!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dohvaća račun u UBL formatu
    ''' </summary>
    ''' <param name="invoiceGuid">(string(36), obavezan) id </param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function GetInvoice(ByVal invoiceGuid As String) As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/Invoice/GetInvoice")

        _logger.AppendLogMessage("*** GetInvoice")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je invoiceGuid unesen
        If String.IsNullOrEmpty(invoiceGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("guid", invoiceGuid))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li invoiceUBL json i da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("invoiceUBL") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <invoiceUBL> i/ili <errorMessage>
            _errorMessage = "GREŠKA: Server nije vratio ulazni račun!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Postavlja status ulaznog računa
    ''' </summary>
    ''' <param name="invoiceGuid">(string(36), obavezan) id ulaznog računa kojemu se postavlja novi status</param>
    ''' <param name="invoiceStatus">(int, obavezan) Sifra novog statusa</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function SetInvoiceStatus(ByVal invoiceGuid As String, ByVal invoiceStatus As Integer) As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/Invoice/SetInvoiceStatus")

        _logger.AppendLogMessage("*** SetInvoiceStatus")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je invoiceGuid unesen
        If String.IsNullOrEmpty(invoiceGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("guid", invoiceGuid))
            requestBody.Add(New JProperty("invoiceStatus", invoiceStatus))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <errorMessage> ili on nije prazan
            _errorMessage = "GREŠKA: Server nije potvrdio promjenu statusa!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dohvaća vizualizaciju ulaznog računa
    ''' </summary>
    ''' <param name="invoiceGuid">(string(36), obavezan) id ulaznog računa čija se vizualizacija dohvaća</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function GetInvoiceDetailVisualization(ByVal invoiceGuid As String) As Boolean
        ' url servisa je definiran u klasi uz mogućnost izmjene ServiceUrl property-a
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/Invoice/GetInvoiceDetailVisualization")

        _logger.AppendLogMessage("*** GetInvoiceDetailVisualization")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' provjeri da li je invoiceGuid unesen
        If String.IsNullOrEmpty(invoiceGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("guid", invoiceGuid))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li invoiceDetailVisualization json i da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("invoiceDetailVisualization") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <invoiceDetailVisualization> i/ili <errorMessage>
            _errorMessage = "GREŠKA: Server nije vratio PDF ulaznog račun!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pošaljilac e-računa potvrđuje uplatu računa
    ''' </summary>
    ''' <param name="companyGuid">(string(36), obavezan) Oib/GUID kompanije za koju se šalje potvrda plaćanja za račun čiji je izdavatelj</param>
    ''' <param name="invoiceGuid">(string(36), obavezan) id računa</param>
    ''' <param name="paymentDate">(string, obavezan) datum plaćanja u formatu dd.MM.yyyy</param>
    ''' <param name="paymentAmount">(double, obavezan) iznos plaćanja</param>
    ''' <param name="paymentMethod">(int, obavezan) Način plaćanja</param>
    ''' <param name="markAsPaidInFull">(bool, obavezan) True za puni iznos plaćanja računa</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function AddPaymentForSendingInvoice(ByVal companyGuid As String, ByVal invoiceGuid As String, ByVal paymentDate As String, ByVal paymentAmount As Double, ByVal paymentMethod As Integer, ByVal markAsPaidInFull As Boolean) As Boolean
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/EReporting/AddPaymentForSendingInvoice")

        _logger.AppendLogMessage("*** AddPaymentForSendingInvoice")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' Provjeri obavezne parametre
        If String.IsNullOrEmpty(companyGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID tvrtke!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Provjeri obavezne parametre
        If String.IsNullOrEmpty(invoiceGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Provjeri obavezne parametre
        If String.IsNullOrEmpty(paymentDate) Then
            _errorMessage = "GREŠKA: Neispravan datum plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("companyGuid", companyGuid))
            requestBody.Add(New JProperty("guid", invoiceGuid))

            Dim temporaryDate As DateTime = DateTime.ParseExact(paymentDate, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            Dim formattedPaymentDate = temporaryDate.ToString("yyyy-MM-dd")

            requestBody.Add(New JProperty("paymentDate", formattedPaymentDate))

            requestBody.Add(New JProperty("paymentAmount", paymentAmount))

            requestBody.Add(New JProperty("paymentMethod", paymentMethod))

            requestBody.Add(New JProperty("markAsPaidInFull", markAsPaidInFull))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li messageId i da se vratio errorMessage, te da je prazan
            If jsonParsed.ContainsKey("messageId") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Odgovor nema u sebi <messageId> i/ili <errorMessage>
            _errorMessage = "GREŠKA: Server nije vratio potvrdu plaćanja računa!"

            ' Ako je pronađen <errorMessage> ažuriraj ga
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)


            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Šalje zahtjev za odbijanje e-računa
    ''' </summary>
    ''' <param name="companyGuid">(string(36), obavezan) Oib/GUID kompanije za koju se vrši odbijanje računa</param>
    ''' <param name="invoiceGuid">(string(36), obavezan) id računa</param>
    ''' <param name="rejectReasonType">(int, obavezan) Tip razloga za odbijanje e-računa</param>
    ''' <param name="rejectionReasonDescription">(string, obavezan) Razlog odbijanja</param>
    ''' <returns>
    ''' True/False
    ''' </returns>
    Public Function RejectInvoice(ByVal companyGuid As String, ByVal invoiceGuid As String, ByVal rejectReasonType As Integer, ByVal rejectionReasonDescription As String) As Boolean
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/EReporting/RejectInvoice")

        _logger.AppendLogMessage("*** RejectInvoice")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' Provjeri obavezne parametre
        If String.IsNullOrEmpty(companyGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID tvrtke!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Provjeri obavezne parametre
        If String.IsNullOrEmpty(invoiceGuid) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Provjeri obavezne parametre
        If String.IsNullOrEmpty(rejectionReasonDescription) Then
            _errorMessage = "GREŠKA: Neispravan razlog odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)

            Return False
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("companyGuid", companyGuid))
            requestBody.Add(New JProperty("guid", invoiceGuid))
            requestBody.Add(New JProperty("rejectReasonType", rejectReasonType))
            requestBody.Add(New JProperty("rejectionReasonDescription", rejectionReasonDescription))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li odgovor servera
            If jsonParsed.ContainsKey("messageId") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                Return True
            End If

            ' Server nije vratio očekivani odgovor
            _errorMessage = "GREŠKA: Server nije vratio potvrdu odbijanja računa!"

            ' Postoji li greška na serveru
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Provjera primatelja na AMS adresnom registru
    ''' </summary>
    ''' <param name="identifier">(string, obavezan) Identifier primatelja</param>
    ''' <returns>
    ''' Integer:
    ''' 0 - Uspješna provjera, primatelj je registriran
    ''' 1 - Uspješna provjera, primatelj nije registriran
    ''' 2 - Greška pri provjeri primatelja
    ''' </returns>
    Public Function CheckParticipant(ByVal identifier As String) As Integer
        Dim localServiceUrl As String = String.Concat(_serviceUrl, "api/Ams/CheckParticipant")

        _logger.AppendLogMessage("*** CheckParticipant")

        ' očisti sve varijable
        CleanState()

        ' provjeri obavezne parametre
        If Not CheckMandatoryParams() Then
            Return 2
        End If

        ' Provjeri obavezne parametre
        If String.IsNullOrEmpty(identifier) Then
            _errorMessage = "GREŠKA: Neispravan identifier tvrtke!"
            _logger.AppendLogMessage(_errorMessage)

            Return 2
        End If

        ' Instanciraj http request za REST servis
        Dim restRequest As HttpWebRequest = HttpWebRequest.Create(localServiceUrl)

        ' Posatavi odgovarajući Content-type i Accept
        restRequest.ContentType = "application/json"
        restRequest.Accept = "application/json"

        ' Dodaj authorization headera
        restRequest.Headers.Add("Authorization", "Bearer " + _accessToken)

        restRequest.Method = "POST"
        restRequest.Timeout = _requestTimeout

        Try
            ' kreiraj json objekt i doodaj listu parametara
            Dim requestBody As New JObject

            requestBody.Add(New JProperty("messageId", Guid.NewGuid()))
            requestBody.Add(New JProperty("scheme", "9934"))
            requestBody.Add(New JProperty("identifier", identifier))

            ' konvertiraj JObject u string
            ' kreiraj string za slanje na servis
            Dim postString As String = requestBody.ToString()

            ' Logiraj string koji će biti poslan serveru
            _logger.LogRequestMessage(localServiceUrl, postString)

            ' Enkodiraj UTF-8 stringa u niz bajtova
            Dim byteString As Byte() = Encoding.UTF8.GetBytes(postString)

            ' upiši niz bajtova na request stream
            Using requestWriter As Stream = restRequest.GetRequestStream()
                ' upisivanje cijele duljine niza kroz 0 offset
                requestWriter.Write(byteString, 0, byteString.Length)
            End Using

            ' Izvršavaj zahtjev i čitaj respons od servisa
            Dim response As WebResponse = restRequest.GetResponse()

            ' čitaj raw odgovora sa servisa
            Using responseReader As New StreamReader(response.GetResponseStream())
                ' spremi cijeli sadržaj response-a
                _serviceResponseRaw = responseReader.ReadToEnd()
            End Using

            _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

            ' Parsiraj odgovor servera
            Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

            ' Provjeri postoji li odgovor servera
            If jsonParsed.ContainsKey("isPublished") AndAlso jsonParsed.ContainsKey("errorMessage") AndAlso String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                If jsonParsed.GetValue("isPublished").ToString() = "True" Then
                    Return 0
                Else
                    Return 1
                End If
            End If

            ' Server nije vratio očekivani odgovor
            _errorMessage = "GREŠKA: Server nije vratio potvrdu registracije u AMS sustavu!!"

            ' Postoji li greška na serveru
            If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
            End If

            _logger.AppendLogMessage(_errorMessage)

            Return 2
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If ex.Response IsNot Nothing Then
                Using postResponse As WebResponse = ex.Response
                    Using postResponseReader As New StreamReader(postResponse.GetResponseStream())
                        _serviceResponseRaw = postResponseReader.ReadToEnd()
                    End Using
                End Using

                _logger.LogResponseMessage(localServiceUrl, _serviceResponseRaw)

                ' pokušaj provjeriti postoji li greška u odgovoru servera
                Try
                    Dim jsonParsed As JObject = JObject.Parse(_serviceResponseRaw)

                    If jsonParsed.ContainsKey("errorMessage") AndAlso Not String.IsNullOrEmpty(jsonParsed.GetValue("errorMessage").ToString()) Then
                        _errorMessage = "GREŠKA: " + jsonParsed.GetValue("errorMessage").ToString()
                    End If
                Catch exParseError As Exception
                End Try
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return 2
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " + ex.Message)

            Return 2
        End Try
    End Function

#End Region
End Class
