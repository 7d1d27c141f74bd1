' Stand-in of the e-invoicing REST service for local runs and tests (not the real service).
' Only the two operations NetServer sends: InviaDocumentoSingolo stores the decoded XML under a new
' name in <cartella>/inviati; MassiveDownload_GetFile takes the file's id as its JSON body (2502), hands
' out <cartella>/ricevuti/2502.* and moves it to <cartella>/scaricati. Authorization must be
' Base64("utente|password").
' Uso: mono RestFE.exe http://127.0.0.1:8085/FatturazioneXmlUser.svc/rest/ utente password cartella
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Xml

Module RestFE
    Private sCartella As String
    Private sAutorizzazione As String
    Private ReadOnly oJson As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Sub Main(ByVal args As String())
        sAutorizzazione = Convert.ToBase64String(Encoding.UTF8.GetBytes(args(1) & "|" & args(2)))
        sCartella = args(3)
        For Each sSotto In {"inviati", "ricevuti", "scaricati"}
            Directory.CreateDirectory(Path.Combine(sCartella, sSotto))
        Next
        Dim oServer As New HttpListener()
        oServer.Prefixes.Add(args(0))
        oServer.Start()
        Console.WriteLine("RestFE in ascolto su " & args(0))
        Do
            Dim oContesto = oServer.GetContext()
            Try
                Rispondi(oContesto)
            Catch ex As Exception
                Scrivi(oContesto.Response, 500, ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Rispondi(ByVal oContesto As HttpListenerContext)
        Dim sCorpo As String
        Using sr As New StreamReader(oContesto.Request.InputStream, Encoding.UTF8)
            sCorpo = sr.ReadToEnd()
        End Using
        If oContesto.Request.Headers("Authorization") <> sAutorizzazione Then
            Scrivi(oContesto.Response, 401, "Accesso non autorizzato")
            Return
        End If
        Dim sOperazione = oContesto.Request.Url.Segments.Last()
        Select Case sOperazione
            Case "InviaDocumentoSingolo"
                Dim oRichiesta As Dictionary(Of String, Object) = oJson.DeserializeObject(sCorpo)
                Dim bDocumento = Convert.FromBase64String(oRichiesta("Base64Content"))
                Try
                    Using ms As New MemoryStream(bDocumento)
                        Call New XmlDocument().Load(ms)
                    End Using
                Catch ex As XmlException
                    Scrivi(oContesto.Response, 400, "XML non valido: " & ex.Message)
                    Return
                End Try
                Dim sNome = "Doc_" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & "_" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".xml"
                File.WriteAllBytes(Path.Combine(sCartella, "inviati", sNome), bDocumento)
                Scrivi(oContesto.Response, 200, oJson.Serialize(New Dictionary(Of String, Object) From {
                    {"Descrizione", "Documento ricevuto: " & bDocumento.Length & " byte"}, {"Esito", "OK"}, {"Nome", sNome}}))
            Case "MassiveDownload_GetFile"
                Dim sId = Convert.ToString(oJson.DeserializeObject(sCorpo))
                Dim oFile = New DirectoryInfo(Path.Combine(sCartella, "ricevuti")).GetFiles(sId & ".*").FirstOrDefault()
                If oFile Is Nothing Then
                    Scrivi(oContesto.Response, 404, "Nessun documento da scaricare")
                    Return
                End If
                Dim bDocumento = File.ReadAllBytes(oFile.FullName)
                Dim sRisposta = oJson.Serialize(New Dictionary(Of String, Object) From {
                    {"FileName", oFile.Name}, {"Content", Encoding.UTF8.GetString(bDocumento)},
                    {"Base64Content", Convert.ToBase64String(bDocumento)},
                    {"OptInfo", bDocumento.Length & " byte, " & oFile.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss")}})
                File.Delete(Path.Combine(sCartella, "scaricati", oFile.Name))
                oFile.MoveTo(Path.Combine(sCartella, "scaricati", oFile.Name))
                Scrivi(oContesto.Response, 200, sRisposta)
            Case Else
                Scrivi(oContesto.Response, 404, "Operazione sconosciuta: " & sOperazione)
        End Select
    End Sub

    Private Sub Scrivi(ByVal oRisposta As HttpListenerResponse, ByVal iStato As Integer, ByVal sTesto As String)
        Dim bTesto = Encoding.UTF8.GetBytes(sTesto)
        oRisposta.StatusCode = iStato
        oRisposta.ContentType = If(iStato = 200, "application/json; charset=utf-8", "text/plain; charset=utf-8")
        oRisposta.ContentLength64 = bTesto.Length
        oRisposta.OutputStream.Write(bTesto, 0, bTesto.Length)
        oRisposta.Close()
    End Sub
End Module
